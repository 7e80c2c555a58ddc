''' <summary>
''' Returns a generated label as the raw bytes of a PDF.
''' </summary>
Public Class EtiquetaPDFReturn
    Public Property PDF As Byte()
End Class
