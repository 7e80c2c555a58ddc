Public Class RegistoUsoViatura
End Class
