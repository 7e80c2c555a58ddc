Public Class dalTiposDestinatario
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalTiposDestinatario

    Public Shared Function GetInstance() As dalTiposDestinatario
        Return Instancia
    End Function

End Class
