Public Class ServicoZona
End Class
