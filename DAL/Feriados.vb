Public Class Feriados
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Feriados

    Public Shared Function GetInstance() As Feriados
        Return Instancia
    End Function

End Class
