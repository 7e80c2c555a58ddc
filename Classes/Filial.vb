Public Class Filial
End Class
