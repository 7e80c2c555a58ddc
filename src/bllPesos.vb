' Forwards weight records to dalPesos. A record is identified by Servico, Pacote and Peso
' together, so deletes and lookups need all three.
Imports DAL
Imports Classes
Public Class bllPesos

    Inherits bllBase

    Shared adp_aux As dalPesos

    Public Shared Sub Inserir(ByVal umPeso As clsPesos)

        adp_aux = dalPesos.GetInstance
        adp_aux.Inserir(umPeso)

    End Sub

    ''' <summary>
    ''' Peso is part of the key, so the caller passes one exact weight rather than a range.
    ''' </summary>
    Public Shared Sub Eliminar(ByVal Servico As String, ByVal Pacote As String, ByVal Peso As Decimal)

        adp_aux = dalPesos.GetInstance
        adp_aux.Eliminar(Servico, Pacote, Peso)

    End Sub

    Public Shared Sub Alterar(ByVal umPeso As clsPesos)

        adp_aux = dalPesos.GetInstance
        adp_aux.Alterar(umPeso)

    End Sub

    Public Shared Function Lista() As List(Of clsPesos)

        adp_aux = dalPesos.GetInstance

        Return adp_aux.Lista

    End Function

    Public Shared Function Ficha(ByVal Servico As String, ByVal Pacote As String, ByVal Peso As Decimal) As clsPesos

        adp_aux = dalPesos.GetInstance

        Return adp_aux.Ficha(Servico, Pacote, Peso)

    End Function

End Class
