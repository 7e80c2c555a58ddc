Public Class UPS_Conta
End Class
