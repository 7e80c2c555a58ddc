Public Class UtilizadorTermoEAlerta
End Class
