Public Class EnvialiaAgencia
End Class
