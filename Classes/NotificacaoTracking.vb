''' <summary>
''' One tracking notice for a consignment note and client reference, sent to a recipient's email
''' address, with its status.
''' </summary>
Public Class NotificacaoTracking
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property ReferenciaCliente As String
    Public Property EmailDestinatario As String
    Public Property Estado As String
    Public Property Data As Date
End Class
