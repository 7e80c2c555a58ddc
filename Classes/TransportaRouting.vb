Public Class TransportaRouting
End Class
