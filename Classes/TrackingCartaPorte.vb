Public Class TrackingCartaPorte
End Class
