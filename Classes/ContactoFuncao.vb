Public Class ContactoFuncao
End Class
