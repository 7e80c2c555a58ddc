Public Class CartaPorteSeguro
End Class
