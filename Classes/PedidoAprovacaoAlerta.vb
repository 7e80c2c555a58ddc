''' <summary>
''' A request to approve a billing alert on a consignment note: the one-byte alert code, notes, who
''' raised it, the operator and approver, and the date.
''' </summary>
Public Class PedidoAprovacaoAlerta
    Public Property ID As Guid
    Public Property CartaPorte As Guid
    Public Property Numero As String
    Public Property Alerta As Byte
    Public Property Observacoes As String
    Public Property OperadorAlerta As String
    Public Property Data As Date
    Public Property Operador As String
    Public Property OperadorAprovacao As String
End Class
