Public Class Envialia
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Envialia

    Public Shared Function GetInstance() As Envialia
        Return Instancia
    End Function

End Class
