Public Class PedidoCartaPorte
End Class
