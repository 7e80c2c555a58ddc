' Forwards rule records to dalRegras_Iva. Each rule is keyed by a single Char Codigo, so Eliminar
' and Ficha take one character, not a string.
Imports DAL
Imports Classes
Public Class bllRegras_Iva

    Inherits bllBase

    ''' <summary>
    ''' Overwritten by every method before it is used.
    ''' </summary>
    Shared adp_aux As dalRegras_Iva

    Public Shared Sub Inserir(ByVal umRegra_Iva As clsRegras_Iva)

        adp_aux = dalRegras_Iva.GetInstance
        adp_aux.Inserir(umRegra_Iva)

    End Sub

    Public Shared Sub Eliminar(ByVal Codigo As Char)

        adp_aux = dalRegras_Iva.GetInstance
        adp_aux.Eliminar(Codigo)

    End Sub

    Public Shared Sub Alterar(ByVal umRegra_Iva As clsRegras_Iva)

        adp_aux = dalRegras_Iva.GetInstance
        adp_aux.Alterar(umRegra_Iva)

    End Sub

    Public Shared Function Lista() As List(Of clsRegras_Iva)

        adp_aux = dalRegras_Iva.GetInstance

        Return adp_aux.Lista

    End Function

    Public Shared Function Ficha(ByVal Codigo As Char) As clsRegras_Iva

        adp_aux = dalRegras_Iva.GetInstance

        Return adp_aux.Ficha(Codigo)

    End Function

End Class
