Public Class Reclamacoes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Reclamacoes

    Public Shared Function GetInstance() As Reclamacoes
        Return Instancia
    End Function

End Class
