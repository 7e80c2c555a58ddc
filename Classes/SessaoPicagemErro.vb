Public Class SessaoPicagemErro
End Class
