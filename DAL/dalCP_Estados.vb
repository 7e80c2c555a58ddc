Public Class dalCP_Estados
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCP_Estados

    Public Shared Function GetInstance() As dalCP_Estados
        Return Instancia
    End Function

End Class
