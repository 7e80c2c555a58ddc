Public Class RecolhaTipos
End Class
