''' <summary>
''' Tracking view of a consignment note: number, client reference, current status and date, the
''' recipient's name, postal code, city and country, and its list of status events.
''' </summary>
Public Class TrackingCartaPorte
    Public Property CartaPorte As String
    Public Property ReferenciaCliente As String
    Public Property Estado As String
    Public Property Data As Date
    Public Property NomeDestinatario As String
    Public Property CodigoPostalDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property PaisDestinatario As String
    Public Property Estados As List(Of clsCP_Estados)
End Class
