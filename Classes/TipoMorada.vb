Public Class TipoMorada
End Class
