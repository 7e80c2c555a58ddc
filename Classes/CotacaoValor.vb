Public Class CotacaoValor
End Class
