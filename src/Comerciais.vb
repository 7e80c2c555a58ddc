' Lista stores DAL.Comerciais.GetInstance in the shared field and returns that layer's list
' unchanged.
Imports System.Data.SqlClient

Public Class Comerciais

    Private Shared adp_aux As DAL.Comerciais

    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.Comercial)
        adp_aux = DAL.Comerciais.GetInstance
        Return adp_aux.Lista
    End Function

End Class
