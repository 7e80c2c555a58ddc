Public Class clsTipos_Pacote
End Class
