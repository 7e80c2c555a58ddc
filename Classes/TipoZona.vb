Public Class TipoZona
End Class
