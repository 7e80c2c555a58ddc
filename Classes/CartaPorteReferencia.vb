''' <summary>
''' Links a consignment note number to the client's own reference, with a status.
''' </summary>
Public Class CartaPorteReferencia
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property ReferenciaCliente As String
    Public Property Estado As String
End Class
