Public Class Reclamacao
End Class
