Public Class clsEntradasArmazem
End Class
