Public Class Reunioes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Reunioes

    Public Shared Function GetInstance() As Reunioes
        Return Instancia
    End Function

End Class
