''' <summary>
''' One tracking event from an outside carrier: consignment note, status, date and notes.
''' </summary>
Public Class TransportaObjectTracking
    Public Property CartaPorte As String
    Public Property Estado As String
    Public Property Data As Date
    Public Property Observacoes As String
End Class
