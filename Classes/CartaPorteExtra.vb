Public Class CartaPorteExtra
End Class
