Public Class Recolha
End Class
