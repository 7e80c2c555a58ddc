Public Class TransTasks
    Inherits dalBase

    Private Shared ReadOnly Instancia As New TransTasks

    Public Shared Function GetInstance() As TransTasks
        Return Instancia
    End Function

End Class
