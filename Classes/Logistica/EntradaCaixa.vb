Namespace Logistica

    ''' <summary>
    ''' One inbound line: a locator, the client order and how many boxes it has.
    ''' </summary>
    Public Class EntradaCaixa
        Public Property Localizador As String
        Public Property PedidoCliente As String
        Public Property NCaixas As Integer
    End Class

End Namespace
