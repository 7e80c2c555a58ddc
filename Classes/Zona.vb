Public Class Zona
End Class
