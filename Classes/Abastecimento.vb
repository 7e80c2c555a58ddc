Public Class Abastecimento
End Class
