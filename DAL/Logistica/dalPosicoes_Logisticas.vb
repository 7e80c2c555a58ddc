Namespace Logistica

    Public Class dalPosicoes_Logisticas
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New dalPosicoes_Logisticas

        Public Shared Function GetInstance() As dalPosicoes_Logisticas
            Return Instancia
        End Function

    End Class

End Namespace
