Public Class dalServicos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalServicos

    Public Shared Function GetInstance() As dalServicos
        Return Instancia
    End Function

End Class
