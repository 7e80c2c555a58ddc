Public Class clsZonas
End Class
