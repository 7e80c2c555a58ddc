Public Class Rotas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Rotas

    Public Shared Function GetInstance() As Rotas
        Return Instancia
    End Function

End Class
