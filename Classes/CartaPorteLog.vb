Public Class CartaPorteLog
End Class
