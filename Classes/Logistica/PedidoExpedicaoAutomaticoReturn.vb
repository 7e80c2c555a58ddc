Namespace Logistica

    Public Class PedidoExpedicaoAutomaticoReturn
    End Class

End Namespace
