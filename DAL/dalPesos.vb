Public Class dalPesos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalPesos

    Public Shared Function GetInstance() As dalPesos
        Return Instancia
    End Function

End Class
