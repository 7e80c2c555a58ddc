Public Class PedidoExportacao
End Class
