Public Class PedidoAprovacaoAlerta
End Class
