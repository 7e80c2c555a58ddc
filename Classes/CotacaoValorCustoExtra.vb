''' <summary>
''' One extra cost in a quote: the cost code, its description and final value.
''' </summary>
Public Class CotacaoValorCustoExtra
    Public Property CustoAdicional As String
    Public Property Descricao As String
    Public Property ValorFinal As Decimal
End Class
