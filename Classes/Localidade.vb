Public Class Localidade
End Class
