Public Class Opcao
End Class
