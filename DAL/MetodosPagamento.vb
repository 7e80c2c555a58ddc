''' <summary>
''' Lists every payment method in MetodosPagamento, sorted by Codigo, through one shared instance.
''' </summary>
Public Class MetodosPagamento
    Inherits dalBase

    Private Shared ReadOnly Instancia As New MetodosPagamento

    Public Shared Function GetInstance() As MetodosPagamento
        Return Instancia
    End Function

    Public Function Lista() As List(Of MetodoPagamento)
        Return ListaDe(Of MetodoPagamento)("SELECT * FROM MetodosPagamento ORDER BY Codigo")
    End Function

End Class
