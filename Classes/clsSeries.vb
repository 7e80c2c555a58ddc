Public Class clsSeries
End Class
