Public Class RecolhaEstados
End Class
