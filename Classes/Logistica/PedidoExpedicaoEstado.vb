Namespace Logistica

    ''' <summary>
    ''' One status change of a dispatch order, by Guid and reference; an unset Estado is 0, which
    ''' matches no member of enumPedidoExpedicaoEstado.
    ''' </summary>
    Public Class PedidoExpedicaoEstado
        Public Property ID As Long
        Public Property Pedido_Expedicao As Guid
        Public Property Referencia As String
        Public Property Estado As enumPedidoExpedicaoEstado
        Public Property Data As Date
    End Class

End Namespace
