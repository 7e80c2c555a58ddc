Public Class FormatoEtiqueta
End Class
