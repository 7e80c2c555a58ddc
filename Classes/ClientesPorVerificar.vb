Public Class ClientesPorVerificar
End Class
