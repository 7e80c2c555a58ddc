Public Class Rota
End Class
