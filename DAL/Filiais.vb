Public Class Filiais
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Filiais

    Public Shared Function GetInstance() As Filiais
        Return Instancia
    End Function

End Class
