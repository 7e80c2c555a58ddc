Public Class dalTipo_Servico
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalTipo_Servico

    Public Shared Function GetInstance() As dalTipo_Servico
        Return Instancia
    End Function

End Class
