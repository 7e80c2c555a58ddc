Public Class clsCustosAdicionais
End Class
