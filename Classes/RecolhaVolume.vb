''' <summary>
''' One parcel group of a pickup: type, description, weight and count.
''' </summary>
Public Class RecolhaVolume
    Public Property Tipo As String
    Public Property Descricao As String
    Public Property Peso As Decimal
    Public Property Volumes As Short
End Class
