Public Class PedidoCotacao
End Class
