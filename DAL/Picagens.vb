Public Class Picagens
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Picagens

    Public Shared Function GetInstance() As Picagens
        Return Instancia
    End Function

End Class
