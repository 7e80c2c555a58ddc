Public Class clsServico_Pacotes
End Class
