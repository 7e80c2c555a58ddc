Public Class EntidadeServicoPrecos
End Class
