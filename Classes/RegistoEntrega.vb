Public Class RegistoEntrega
End Class
