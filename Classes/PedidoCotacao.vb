''' <summary>
''' Input for a price quote: client; origin and destination by country code and name, postal code
''' and locality; package type; volume count, weight and dimensions; and optional services as flags,
''' where COD and insurance each also carry an amount.
''' </summary>
Public Class PedidoCotacao
    Public Property Cliente As String
    Public Property PaisOrigem As String
    Public Property PaisOrigemNome As String
    Public Property CodigoPostalOrigem As String
    Public Property LocalidadeOrigem As String
    Public Property PaisDestino As String
    Public Property PaisDestinoNome As String
    Public Property CodigoPostalDestino As String
    Public Property LocalidadeDestino As String
    Public Property TipoPacote As String
    Public Property TipoPacoteNome As String
    Public Property Volumes As Integer
    Public Property Peso As Decimal
    Public Property Comprimento As Decimal
    Public Property Largura As Decimal
    Public Property Altura As Decimal
    Public Property COD As Boolean
    Public Property CODValor As Decimal
    Public Property Seguro As Boolean
    Public Property SeguroValor As Decimal
    Public Property DAC As Boolean
    ''' <summary>
    ''' These plain Boolean flags start False, so any option not set is off.
    ''' </summary>
    Public Property EntregaParticulares As Boolean
    Public Property SaidaSabado As Boolean
    Public Property EntregaSabado As Boolean
End Class
