Public Class Logs
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Logs

    Public Shared Function GetInstance() As Logs
        Return Instancia
    End Function

End Class
