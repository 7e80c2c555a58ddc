''' <summary>
''' One scanned parcel: its barcode, the operator who scanned it, and when.
''' </summary>
Public Class CartaPorteRecolhidaPacote
    Public Property BarCode As String
    Public Property Operador As String
    Public Property Data As Date
End Class
