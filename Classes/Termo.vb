Public Class Termo
End Class
