Public Class dalSeries
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalSeries

    Public Shared Function GetInstance() As dalSeries
        Return Instancia
    End Function

End Class
