Namespace Logistica

    Public Class PedidoExpedicaoAutomatico
    End Class

End Namespace
