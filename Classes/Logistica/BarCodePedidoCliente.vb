Namespace Logistica

    Public Class BarCodePedidoCliente
    End Class

End Namespace
