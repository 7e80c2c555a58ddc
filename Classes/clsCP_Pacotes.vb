Public Class clsCP_Pacotes
End Class
