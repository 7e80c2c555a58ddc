Public Class PaisEstado
End Class
