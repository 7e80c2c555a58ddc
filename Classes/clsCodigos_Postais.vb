Public Class clsCodigos_Postais
End Class
