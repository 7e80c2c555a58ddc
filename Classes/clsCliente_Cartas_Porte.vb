''' <summary>
''' Row of a client's carta porte list: a Guid ID and CartaPorte code, client and service, status,
''' recipient name, city and country, notes, and three flags for billing error, manual follow-up and
''' urgent sending.
''' </summary>
Public Class clsCliente_Cartas_Porte
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Nome As String
    Public Property Data As Date
    Public Property Servico As String
    Public Property Estado As String
    Public Property NomeDestinatario As String
    Public Property CidadeDestinatario As String
    Public Property PaisDestinatario As String
    Public Property Observacoes As String
    Public Property ErroFaturacao As Boolean
    Public Property AcompanhamentoManual As Boolean
    Public Property EnvioUrgente As Boolean
End Class
