Public Class dalCartas_Porte
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCartas_Porte

    Public Shared Function GetInstance() As dalCartas_Porte
        Return Instancia
    End Function

End Class
