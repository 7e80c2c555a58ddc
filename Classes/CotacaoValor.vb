Public Class CotacaoValor
    Public Property Servico As String
    Public Property ModoFaturacao As String
    ''' <summary>"*" when the value comes from the general table (the client has no table of its own).</summary>
    Public Property TabelaGeral As String
    Public Property Zona As String
    Public Property PesoTaxavel As Decimal
    Public Property Valor As Decimal
    Public Property TaxaCombustivel As Decimal
    Public Property ValorFinal As Decimal
    Public Property ValorTotal As Decimal
    Public Property Erros As String
    Public Property Extras As List(Of CotacaoValorCustoExtra)
End Class
