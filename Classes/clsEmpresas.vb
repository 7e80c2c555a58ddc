Public Class clsEmpresas
End Class
