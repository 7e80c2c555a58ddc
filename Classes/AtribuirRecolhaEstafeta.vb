Public Class AtribuirRecolhaEstafeta
End Class
