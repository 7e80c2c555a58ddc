Public Class clsZonas_Paises
End Class
