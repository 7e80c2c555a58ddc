Public Class clsCarta_Porte_CODs
End Class
