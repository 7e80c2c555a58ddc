Public Class Recolhas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Recolhas

    Public Shared Function GetInstance() As Recolhas
        Return Instancia
    End Function

End Class
