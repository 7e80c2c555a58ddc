Public Class dalConfiguracao
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalConfiguracao

    Public Shared Function GetInstance() As dalConfiguracao
        Return Instancia
    End Function

End Class
