Public Class RegistoPicagens
End Class
