Public Class Log
End Class
