Public Class clsPaises
End Class
