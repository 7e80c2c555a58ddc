Public Class dalJQLista
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalJQLista

    Public Shared Function GetInstance() As dalJQLista
        Return Instancia
    End Function

End Class
