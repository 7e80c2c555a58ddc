Public Class dalCP_Pacotes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCP_Pacotes

    Public Shared Function GetInstance() As dalCP_Pacotes
        Return Instancia
    End Function

End Class
