Public Class clsJQLista
End Class
