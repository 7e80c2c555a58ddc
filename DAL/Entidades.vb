Public Class Entidades
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Entidades

    Public Shared Function GetInstance() As Entidades
        Return Instancia
    End Function

End Class
