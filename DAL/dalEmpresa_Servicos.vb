Public Class dalEmpresa_Servicos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalEmpresa_Servicos

    Public Shared Function GetInstance() As dalEmpresa_Servicos
        Return Instancia
    End Function

End Class
