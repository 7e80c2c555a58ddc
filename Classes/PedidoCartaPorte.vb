''' <summary>
''' Incoming request to create a consignment note: client, service, reference, notes, package type,
''' COD amount, total weight, box count, one set of dimensions, DAC and insurance flags with the
''' goods value, and both addresses.
''' </summary>
Public Class PedidoCartaPorte
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Servico As String
    Public Property Referencia As String
    Public Property Observacoes As String
    Public Property TipoPacote As String
    Public Property DescricaoVolumes As String
    Public Property COD As Decimal
    Public Property PesoTotal As Decimal
    Public Property NCaixas As Integer
    Public Property Altura As Decimal
    Public Property Comprimento As Decimal
    Public Property Largura As Decimal
    Public Property DAC As Boolean
    Public Property Seguro As Boolean
    Public Property Valor_Mercadoria As Decimal
    Public Property MoradaRemetente As clsMorada
    Public Property MoradaDestinatario As clsMorada
    ''' <summary>
    ''' Holds the error text for this request; it stays Nothing when none is set.
    ''' </summary>
    Public Property Erro As String
End Class
