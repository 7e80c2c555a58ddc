Public Class clsCarta_Porte_UPS
End Class
