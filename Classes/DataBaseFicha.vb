Public Class DataBaseFicha
End Class
