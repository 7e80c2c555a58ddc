Public Class clsTiposDestinatario
End Class
