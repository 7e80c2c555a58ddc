Namespace Logistica

    Public Class enumPedidoExpedicaoEstado
    End Class

End Namespace
