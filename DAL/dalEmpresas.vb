Public Class dalEmpresas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalEmpresas

    Public Shared Function GetInstance() As dalEmpresas
        Return Instancia
    End Function

End Class
