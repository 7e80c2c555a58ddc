''' <summary>
''' Decimal Valor of the TaxaCombustivel for one Servico.
''' </summary>
Public Class clsTaxaCombustivelServico
    Public Property Servico As String
    Public Property Valor As Decimal
End Class
