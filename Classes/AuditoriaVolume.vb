Public Class AuditoriaVolume
End Class
