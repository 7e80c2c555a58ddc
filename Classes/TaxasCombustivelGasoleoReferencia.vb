''' <summary>
''' Groups the per-service fuel surcharges set on a date with its reference diesel price.
''' </summary>
Public Class TaxasCombustivelGasoleoReferencia
    Public Property Data As Date
    Public Property ValorGasoleoReferencia As Decimal
    Public Property Taxas As List(Of TaxaCombustivel)
End Class
