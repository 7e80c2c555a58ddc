Public Class PODDigital
End Class
