Public Class clsSimples
End Class
