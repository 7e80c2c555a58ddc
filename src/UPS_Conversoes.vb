' Fetches the DAL.UPS_Conversoes instance into a shared field, then returns its UPS_Conta list.
Imports System.Collections.Generic
Imports Classes
Imports DAL

Public Class UPS_Conversoes

    Dim Shared adp_aux As DAL.UPS_Conversoes

    Public Shared Function Lista() As List(Of Classes.UPS_Conta)
        adp_aux = DAL.UPS_Conversoes.GetInstance()
        Return adp_aux.Lista()
    End Function

End Class
