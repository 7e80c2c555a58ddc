Public Class ClienteServicoPrecos
End Class
