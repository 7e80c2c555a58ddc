''' <summary>
''' Holds a client's price table for one service: weight-step prices, additional per-weight prices,
''' additional costs and extra charges by package type, with a discount and an optional fuel
''' surcharge.
''' </summary>
Public Class ClienteServicoPrecos
    Public Property Cliente As String
    Public Property Servico As String
    Public Property Descricao As String
    ''' <summary>
    ''' Starts True, so a new table is active unless set otherwise.
    ''' </summary>
    Public Property Ativo As Boolean = True
    Public Property Desconto As Decimal
    Public Property TaxaCombustivel As Decimal?
    Public Property Data As Date?
    Public Property Operador As String
    ''' <summary>
    ''' All four lists start as Nothing until they are assigned.
    ''' </summary>
    Public Property Pesos As List(Of ServicoPrecoPeso)
    Public Property PesosAdicionais As List(Of ServicoPrecoPeso)
    Public Property CustosAdicionais As List(Of clsCustosAdicionais)
    Public Property TiposVolumesExtras As List(Of ServicoTipoVolumeExtra)
End Class
