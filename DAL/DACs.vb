Public Class DACs
    Inherits dalBase

    Private Shared ReadOnly Instancia As New DACs

    Public Shared Function GetInstance() As DACs
        Return Instancia
    End Function

End Class
