Public Class MetodosPagamento
    Inherits dalBase

    Private Shared ReadOnly Instancia As New MetodosPagamento

    Public Shared Function GetInstance() As MetodosPagamento
        Return Instancia
    End Function

End Class
