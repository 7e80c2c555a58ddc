Public Class Extras
End Class
