''' <summary>
''' Reports an error message for one scanned barcode.
''' </summary>
Public Class ErroPicagem
    Public Property BarCode As String
    Public Property Erro As String
End Class
