Public Class dalEstados
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalEstados

    Public Shared Function GetInstance() As dalEstados
        Return Instancia
    End Function

End Class
