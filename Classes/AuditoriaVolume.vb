''' <summary>
''' Carries the measured weight and three dimensions of one parcel, found by barcode, with the
''' operator who measured it.
''' </summary>
Public Class AuditoriaVolume
    Public Property BarCode As String
    Public Property Peso As Decimal
    Public Property Altura As Decimal
    Public Property Largura As Decimal
    Public Property Comprimento As Decimal
    Public Property Operador As String
End Class
