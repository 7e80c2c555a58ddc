Public Class SessaoPicagemCaixa
End Class
