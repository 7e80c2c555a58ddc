Public Class clsEnderecos
End Class
