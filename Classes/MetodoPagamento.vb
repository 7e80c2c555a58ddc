Public Class MetodoPagamento
End Class
