Public Class SessaoPicagem
End Class
