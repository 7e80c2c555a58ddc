Public Class CartaPorteReferencia
End Class
