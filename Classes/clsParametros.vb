Public Class clsParametros
End Class
