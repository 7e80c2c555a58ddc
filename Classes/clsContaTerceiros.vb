Public Class clsContaTerceiros
End Class
