''' <summary>
''' One extra charge on a consignment note: its code, description and decimal value.
''' </summary>
Public Class CartaPorteExtra
    Public Property CartaPorte As Guid?
    Public Property Extra As String
    Public Property Descricao As String
    Public Property Valor As Decimal
End Class
