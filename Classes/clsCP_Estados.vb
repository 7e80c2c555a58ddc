Public Class clsCP_Estados
End Class
