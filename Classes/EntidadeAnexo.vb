Public Class EntidadeAnexo
End Class
