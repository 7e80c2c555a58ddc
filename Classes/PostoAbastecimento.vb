Public Class PostoAbastecimento
End Class
