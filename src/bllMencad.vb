Imports DAL
Imports Classes
''' <summary>
''' Postal-code records, identified by country together with postal code. Eliminar and Ficha need
''' both, and neither is checked for empty values here.
''' </summary>
Public Class bllMencad

    Inherits bllBase

    Shared adp_aux As dalMencad

    Public Shared Sub Inserir(ByVal umMencad As clsMencad)

        adp_aux = dalMencad.GetInstance
        adp_aux.Inserir(umMencad)

    End Sub

    Public Shared Sub Eliminar(ByVal Pais As String, ByVal Codigo_Postal As String)

        adp_aux = dalMencad.GetInstance
        adp_aux.Eliminar(Pais, Codigo_Postal)

    End Sub

    Public Shared Sub Alterar(ByVal umMencad As clsMencad)

        adp_aux = dalMencad.GetInstance
        adp_aux.Alterar(umMencad)

    End Sub

    Public Shared Function Lista() As List(Of clsMencad)

        adp_aux = dalMencad.GetInstance

        Return adp_aux.Lista

    End Function

    Public Shared Function Ficha(ByVal Pais As String, ByVal Codigo_Postal As String) As clsMencad

        adp_aux = dalMencad.GetInstance

        Return adp_aux.Ficha(Pais, Codigo_Postal)

    End Function

End Class
