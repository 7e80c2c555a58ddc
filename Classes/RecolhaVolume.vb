Public Class RecolhaVolume
End Class
