Public Class Comercial
End Class
