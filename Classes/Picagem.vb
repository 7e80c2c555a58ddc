''' <summary>
''' One barcode scan in a session, for a consignment note, by an operator.
''' </summary>
Public Class Picagem
    Public Property Sessao As String
    Public Property CartaPorte As String
    Public Property BarCode As String
    Public Property Operador As String
    Public Property Data As Date
End Class
