Namespace Logistica

    Public Class EntradasCaixa
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New EntradasCaixa

        Public Shared Function GetInstance() As EntradasCaixa
            Return Instancia
        End Function

    End Class

End Namespace
