Public Class Task
End Class
