Public Class Comerciais
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Comerciais

    Public Shared Function GetInstance() As Comerciais
        Return Instancia
    End Function

End Class
