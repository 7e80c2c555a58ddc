Public Class dalRegisto_Clientes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalRegisto_Clientes

    Public Shared Function GetInstance() As dalRegisto_Clientes
        Return Instancia
    End Function

End Class
