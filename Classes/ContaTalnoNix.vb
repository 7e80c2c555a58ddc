Public Class ContaTalnoNix
End Class
