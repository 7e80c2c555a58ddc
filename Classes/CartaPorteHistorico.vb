''' <summary>
''' One history row of a consignment note: the number as text, an optional date, the service, the
''' recipient's name and country, the parcel count, the weight and the status.
''' </summary>
Public Class CartaPorteHistorico
    Public Property Carta_Porte As String
    Public Property Data As Date?
    Public Property Servico As String
    Public Property NomeDestinatario As String
    Public Property PaisDestinatario As String
    Public Property Volumes As Integer
    Public Property Peso As Decimal
    Public Property Estado As String
End Class
