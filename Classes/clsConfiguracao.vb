Public Class clsConfiguracao
End Class
