Public Class RotaTipos
End Class
