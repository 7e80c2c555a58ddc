Public Class clsServicos
End Class
