Public Class clsCliente_Cartas_Porte
End Class
