Public Class clsClienteServico
End Class
