Namespace Logistica

    ''' <summary>
    ''' One stored box: client, locator, packing list, client order, barcode and warehouse position,
    ''' with optional dates for its entry, scan and exit.
    ''' </summary>
    Public Class clsCaixa
        Public Property Caixa As Guid
        Public Property Cliente As String
        Public Property Localizador As String
        Public Property PackingList As String
        Public Property PedidoCliente As String
        Public Property Barcode As String
        Public Property Posicao_Logistica As clsPosicao_Logistica
        Public Property Data As Date?
        Public Property DataPicagem As Date?
        ''' <summary>
        ''' Nullable, so Nothing means no dispatch order is linked to this box.
        ''' </summary>
        Public Property Pedido_Expedicao As Guid?
        Public Property Carta_Porte As String
        Public Property DataSaida As Date?
    End Class

End Namespace
