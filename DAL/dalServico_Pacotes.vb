Public Class dalServico_Pacotes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalServico_Pacotes

    Public Shared Function GetInstance() As dalServico_Pacotes
        Return Instancia
    End Function

End Class
