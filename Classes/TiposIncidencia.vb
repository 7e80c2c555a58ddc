Public Class TiposIncidencia
End Class
