Public Class clsUtilizadores
End Class
