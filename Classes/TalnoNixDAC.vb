Public Class TalnoNixDAC
End Class
