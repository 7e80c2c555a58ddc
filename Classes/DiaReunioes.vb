Public Class DiaReunioes
End Class
