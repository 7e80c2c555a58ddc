Public Class clsServico_Cartas_Porte
End Class
