Public Class dalMencad
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalMencad

    Public Shared Function GetInstance() As dalMencad
        Return Instancia
    End Function

End Class
