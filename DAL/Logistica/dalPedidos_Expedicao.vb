Namespace Logistica

    Public Class dalPedidos_Expedicao
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New dalPedidos_Expedicao

        Public Shared Function GetInstance() As dalPedidos_Expedicao
            Return Instancia
        End Function

    End Class

End Namespace
