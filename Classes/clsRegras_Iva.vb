Public Class clsRegras_Iva
End Class
