Namespace Logistica

    ''' <summary>
    ''' One locator of a client, with its client order, packing list and number of boxes.
    ''' </summary>
    Public Class clsClienteLocalizadores
        Public Property Cliente As String
        Public Property Localizador As String
        Public Property PedidoCliente As String
        Public Property PackingList As String
        Public Property NCaixas As Integer
    End Class

End Namespace
