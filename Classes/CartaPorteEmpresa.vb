Public Class CartaPorteEmpresa
End Class
