Public Class PesquisaCartasPorte
End Class
