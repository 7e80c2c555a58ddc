''' <summary>
''' A Servico enabled for a Cliente, with description, an Ativo flag and a Decimal Desconto.
''' </summary>
Public Class clsClienteServico
    Public Property Cliente As String
    Public Property Servico As String
    Public Property Descricao As String
    Public Property Ativo As Boolean
    Public Property Desconto As Decimal
End Class
