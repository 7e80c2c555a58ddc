Public Class dalZonas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZonas

    Public Shared Function GetInstance() As dalZonas
        Return Instancia
    End Function

End Class
