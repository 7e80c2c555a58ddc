Namespace Logistica

    ''' <summary>
    ''' Links a dispatch order to its consignment note and the identifiers, as strings, of the boxes
    ''' under it.
    ''' </summary>
    Public Class PedidosExpedicaoCartaPorteCaixas
        Public Property Pedido_Expedicao As Guid
        Public Property Referencia As String
        Public Property Carta_Porte As String
        Public Property Caixas As New List(Of String)
    End Class

End Namespace
