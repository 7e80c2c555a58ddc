' Lista reloads DAL.ContactoFuncoes.GetInstance into the shared field and returns its list as
' given.
Imports System.Data.SqlClient

Public Class ContactoFuncoes

    Private Shared adp_aux As DAL.ContactoFuncoes

    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.ContactoFuncao)
        adp_aux = DAL.ContactoFuncoes.GetInstance
        Return adp_aux.Lista
    End Function
End Class
