Public Class clsEmpresa_Servicos
End Class
