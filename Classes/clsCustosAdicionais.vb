''' <summary>
''' Extra-cost code with description and the two Decimal rates Valor and ValorKg.
''' </summary>
Public Class clsCustosAdicionais
    Public Property CustoAdicional As String
    Public Property Descricao As String
    Public Property Valor As Decimal
    Public Property ValorKg As Decimal
End Class
