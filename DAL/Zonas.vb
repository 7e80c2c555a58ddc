Public Class Zonas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Zonas

    Public Shared Function GetInstance() As Zonas
        Return Instancia
    End Function

End Class
