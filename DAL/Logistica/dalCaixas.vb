Namespace Logistica

    Public Class dalCaixas
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New dalCaixas

        Public Shared Function GetInstance() As dalCaixas
            Return Instancia
        End Function

    End Class

End Namespace
