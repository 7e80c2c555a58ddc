Public Class Opcoes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Opcoes

    Public Shared Function GetInstance() As Opcoes
        Return Instancia
    End Function

End Class
