Public Class Routing
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Routing

    Public Shared Function GetInstance() As Routing
        Return Instancia
    End Function

End Class
