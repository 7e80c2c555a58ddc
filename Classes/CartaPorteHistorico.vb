Public Class CartaPorteHistorico
End Class
