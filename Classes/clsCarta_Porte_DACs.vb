Public Class clsCarta_Porte_DACs
End Class
