''' <summary>
''' Lists every account row ordered by Conta, through the shared instance GetInstance returns.
''' </summary>
Public Class UPS_Conversoes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New UPS_Conversoes

    Public Shared Function GetInstance() As UPS_Conversoes
        Return Instancia
    End Function

    Public Function Lista() As List(Of UPS_Conta)
        Return ListaDe(Of UPS_Conta)("SELECT * FROM UPS_Contas ORDER BY Conta")
    End Function

End Class
