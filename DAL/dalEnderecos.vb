Public Class dalEnderecos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalEnderecos

    Public Shared Function GetInstance() As dalEnderecos
        Return Instancia
    End Function

End Class
