Public Class clsPesos
End Class
