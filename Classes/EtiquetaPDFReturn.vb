Public Class EtiquetaPDFReturn
End Class
