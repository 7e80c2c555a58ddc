Public Class clsCarta_Porte_Cliente
End Class
