''' <summary>
''' Pairs a payment method code with its description.
''' </summary>
Public Class MetodoPagamento
    Public Property Codigo As String
    Public Property Descricao As String
End Class
