Public Class dalUtilizadores
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalUtilizadores

    Public Shared Function GetInstance() As dalUtilizadores
        Return Instancia
    End Function

End Class
