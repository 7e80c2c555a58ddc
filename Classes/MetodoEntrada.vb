Public Class MetodoEntrada
End Class
