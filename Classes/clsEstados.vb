Public Class clsEstados
End Class
