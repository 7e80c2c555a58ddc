' Both methods refresh the shared adp_aux from DAL.DACs.GetInstance and delegate to it, and
' deleteDACs passes the Guid list through without any null or emptiness check here.
Imports System.Data.SqlClient

Public Class DACs
    Inherits bllBase

    Private Shared adp_aux As DAL.DACs

    Public Shared Function getDACs() As System.Collections.Generic.List(Of Classes.TalnoNixDAC)
        adp_aux = DAL.DACs.GetInstance
        Return adp_aux.getDACs
    End Function

    Public Shared Sub deleteDACs(ByVal IDs As List(Of System.Guid))
        adp_aux = DAL.DACs.GetInstance
        adp_aux.deleteDACs(IDs)
    End Sub

End Class
