Public Class TalnoNixPOD
End Class
