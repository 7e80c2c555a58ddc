Public Class EntidadeMorada
End Class
