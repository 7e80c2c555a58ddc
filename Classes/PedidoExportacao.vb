''' <summary>
''' One export request: number, optional template, company, operator, consignment notes, date,
''' optional sending date and error text.
''' </summary>
Public Class PedidoExportacao
    Public Property Pedido As Long
    Public Property Modelo As Integer?
    Public Property Empresa As String
    Public Property Operador As String
    Public Property CartasPorte As List(Of String)
    Public Property Data As Date
    Public Property DataEnvio As Date?
    Public Property Erros As String
End Class
