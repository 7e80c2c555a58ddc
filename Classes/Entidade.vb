''' <summary>
''' Describes a prospect or client, as Tipo tells, with code, name, tax number, branch, business
''' area, status, entry method, salesperson and notes, plus its main address, outside account
''' details, pickup days, extra addresses and attachments. The nested objects and lists start as
''' Nothing until they are filled.
''' </summary>
Public Class Entidade
    Public Property ID As Guid
    Public Property Codigo As String
    Public Property Tipo As TiposEntidade
    Public Property Nome As String
    Public Property NIF As String
    ''' <summary>
    ''' Nullable, so Nothing means not known, as distinct from True or False.
    ''' </summary>
    Public Property Particular As Boolean?
    Public Property Filial As String
    Public Property AreaNegocio As String
    Public Property Situacao As String
    Public Property MetodoEntrada As String
    ''' <summary>
    ''' Optional Guid; Nothing means no salesperson is set.
    ''' </summary>
    Public Property Comercial As Guid?
    Public Property Cliente As String
    ''' <summary>
    ''' Starts True, while VIP starts False as a plain Boolean.
    ''' </summary>
    Public Property Ativo As Boolean = True
    Public Property VIP As Boolean
    Public Property EnvioFaturaAutomaticaEmails As String
    Public Property Notas As String
    Public Property Operador As String
    Public Property DataCriacao As Date?
    Public Property Morada As EntidadeMorada
    Public Property ContasExternas As EntidadeContasExternas
    Public Property DiasRecolha As List(Of DiaRecolha)
    Public Property Moradas As List(Of EntidadeMorada)
    Public Property Anexos As List(Of EntidadeAnexo)
End Class
