''' <summary>
''' Lista forwards straight to DAL.MetodosPagamento.GetInstance and returns its list untouched.
''' </summary>
Public Class MetodosPagamento
    Inherits bllBase

    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.MetodoPagamento)
        Return DAL.MetodosPagamento.GetInstance.Lista
    End Function

End Class
