Public Class ServicoPacotesPesos
End Class
