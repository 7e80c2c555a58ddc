Public Class dalPaises
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalPaises

    Public Shared Function GetInstance() As dalPaises
        Return Instancia
    End Function

End Class
