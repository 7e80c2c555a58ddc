''' <summary>
''' Settings of one Servico. They include its Empresa and Empresa_Servico links, an internal code,
''' an account and a ModoFaturacao text, and Boolean switches such as Ativo, Entrega_Sabado,
''' Cobranca, DAC, Seguro, scheduling, ForcaMedidas, Etiqueta and Taxas. Decimal limits cover
''' volumes, weight, volumetry, each dimension and the perimeter, with Peso_Max_CP and
''' Volumetria_Max_CP beside them. PerimetroFormulaCalculo chooses the perimeter formula, and
''' TiposVolumes lists ServicoTipoVolumeExtra entries.
''' </summary>
Public Class clsServicos
    Public Property Servico As String
    Public Property Descricao As String
    Public Property Empresa As String
    Public Property Empresa_Servico As String
    Public Property ServicoInterno As String
    Public Property ContaUPS As String
    Public Property ModoFaturacao As String
    Public Property Ativo As Boolean
    Public Property Entrega_Sabado As Boolean
    Public Property Cobranca As Boolean
    Public Property CobrancaDinheiro As Boolean
    Public Property DAC As Boolean
    Public Property Seguro As Boolean
    Public Property Recolha_Entrega As Boolean
    Public Property AgendamentoEntrega As Boolean
    Public Property AgendamentoRecolha As Boolean
    Public Property ForcaMedidas As Boolean
    Public Property Etiqueta As Boolean
    Public Property Taxas As Boolean
    Public Property N_Volumes_MAX As Integer
    Public Property Conversao As Decimal
    Public Property Peso_Max As Decimal
    Public Property Volumetria_MAX As Decimal
    Public Property Largura_MAX As Decimal
    Public Property Comprimento_MAX As Decimal
    Public Property Altura_MAX As Decimal
    Public Property PerimetroFormulaCalculo As PerimetroFormulasCalculo
    Public Property Perimetro As Decimal
    Public Property PerimetroMAX As Decimal
    Public Property Peso_Max_CP As Decimal
    Public Property Volumetria_Max_CP As Decimal
    Public Property TiposVolumes As List(Of ServicoTipoVolumeExtra)
End Class
