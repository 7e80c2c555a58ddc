Public Class UPS_Conversoes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New UPS_Conversoes

    Public Shared Function GetInstance() As UPS_Conversoes
        Return Instancia
    End Function

End Class
