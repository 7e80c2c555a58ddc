Public Class Entidade
End Class
