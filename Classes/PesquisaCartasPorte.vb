''' <summary>
''' Search filters for consignment notes: client, number, reference, recipient, status, and an
''' optional date range from start to end.
''' </summary>
Public Class PesquisaCartasPorte
    Public Property Cliente As String
    Public Property CartaPorte As String
    Public Property ReferenciaCliente As String
    Public Property NomeDestinatario As String
    Public Property Estado As String
    Public Property DataInicio As Date?
    Public Property DataFim As Date?
End Class
