Public Class clsMorada
End Class
