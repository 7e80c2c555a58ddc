Public Class clsZona_Clientes
End Class
