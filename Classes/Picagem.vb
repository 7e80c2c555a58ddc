Public Class Picagem
End Class
