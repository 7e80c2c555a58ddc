Public Class EntidadeLista
End Class
