Public Class Reuniao
End Class
