Public Class dalTipos_Pacote
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalTipos_Pacote

    Public Shared Function GetInstance() As dalTipos_Pacote
        Return Instancia
    End Function

End Class
