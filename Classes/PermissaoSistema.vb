Public Class PermissaoSistema
End Class
