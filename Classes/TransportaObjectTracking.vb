Public Class TransportaObjectTracking
End Class
