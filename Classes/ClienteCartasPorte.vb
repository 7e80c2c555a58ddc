Public Class ClienteCartasPorte
End Class
