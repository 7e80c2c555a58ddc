Public Class clsCartas_Porte
End Class
