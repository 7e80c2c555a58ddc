Namespace Logistica

    Public Class ModelosLogistica
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New ModelosLogistica

        Public Shared Function GetInstance() As ModelosLogistica
            Return Instancia
        End Function

    End Class

End Namespace
