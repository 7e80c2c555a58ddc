Public Class clsZona_Preco_KG
End Class
