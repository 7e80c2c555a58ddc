Namespace Logistica

    ''' <summary>
    ''' Links a barcode to a client's order reference.
    ''' </summary>
    Public Class BarCodePedidoCliente
        Public Property Barcode As String
        Public Property PedidoCliente As String
    End Class

End Namespace
