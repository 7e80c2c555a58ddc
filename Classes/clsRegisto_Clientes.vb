Public Class clsRegisto_Clientes
End Class
