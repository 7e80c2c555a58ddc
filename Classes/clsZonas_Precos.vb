Public Class clsZonas_Precos
End Class
