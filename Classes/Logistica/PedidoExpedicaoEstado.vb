Namespace Logistica

    Public Class PedidoExpedicaoEstado
    End Class

End Namespace
