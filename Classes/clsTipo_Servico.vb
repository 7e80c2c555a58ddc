Public Class clsTipo_Servico
End Class
