''' <summary>
''' Account of a system user or client. It holds login, Nome, Cargo and Filial, with Ativo True by
''' default and an optional Entidade Guid; Entidades.ConverterCliente builds one from an entity,
''' using the client code as Username and the Cargo "Cliente". Other members group identity and
''' address fields, billing options and outside-carrier credentials and account codes. There is one
''' ContaTerceiros beside a list of clsContaTerceiros, plus the Short payment codes for carriage and
''' customs charges, which are 0 when the entity had no external accounts. Conversion switches,
''' Decimal discounts, insurance dates, suspension state, packing-list e-mail settings and lists of
''' collection days, permissions, and terms and alerts complete it.
''' </summary>
Public Class clsUtilizadores
    Public Property Username As String
    Public Property Password As String
    Public Property Nome As String
    Public Property Cargo As String
    Public Property Filial As String
    Public Property Ativo As Boolean = True
    Public Property Entidade As Guid?
    Public Property NIF As String
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property Morada As String
    Public Property Pais As String
    Public Property Codigo_Postal As String
    Public Property Localidade As String
    Public Property Email As String
    Public Property Particular As Boolean?
    Public Property Notas As String
    Public Property HoraLimiteRecolha As Date?
    Public Property FichaValidada As Date?
    Public Property Conta_Faturacao As String
    Public Property FaturacaoConsolidada As Boolean
    Public Property EnvioMassivo As Boolean
    Public Property AcessoNegadoCE As Boolean
    Public Property UPS_Conta As String
    Public Property UPS_User As String
    Public Property UPS_Pass As String
    Public Property ContaTerceiros As String
    Public Property ContasTerceiros As List(Of clsContaTerceiros)
    Public Property PagamentoPortes As Short
    Public Property PagamentoDespesasAlfandegarias As Short
    Public Property PagamentoDespesasAlfandegariasConta As String
    Public Property AgenciaEnvialia As String
    Public Property CodigoClienteEnvialia As String
    Public Property AgenciaTipsa As String
    Public Property CodigoClienteTipsa As String
    Public Property TalnoNixConta As String
    Public Property CTTExpressoConta As String
    Public Property CTTExpressoCentro As String
    Public Property EmailQuantumView As String
    Public Property ConverterInterno As Boolean
    Public Property ConverterNacional As Boolean
    Public Property ConverterEspanha As Boolean
    Public Property BloquearAlteracaoServico As Boolean
    Public Property Desconto_Taxa_Combustivel As Decimal
    Public Property Desconto_Contra_Reembolso_Nacional As Decimal
    Public Property Desconto_Contra_Reembolso_Internacional As Decimal
    Public Property Desconto_Seguro_Nacional As Decimal
    Public Property Desconto_Seguro_Internacional As Decimal
    Public Property SeguroNacionalData As Date?
    Public Property SeguroInternacionalData As Date?
    Public Property ContaSuspensa As Boolean
    Public Property MotivoSuspensao As String
    Public Property LogisticaModeloEmailValidacaoPackingList As String
    Public Property EmailsValidacaoPackingList As String
    Public Property DiasRecolha As List(Of DiaRecolha)
    Public Property Permissoes As List(Of PermissaoSistema)
    Public Property TermosEAlertas As List(Of UtilizadorTermoEAlerta)
End Class
