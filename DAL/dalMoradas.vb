Public Class dalMoradas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalMoradas

    Public Shared Function GetInstance() As dalMoradas
        Return Instancia
    End Function

End Class
