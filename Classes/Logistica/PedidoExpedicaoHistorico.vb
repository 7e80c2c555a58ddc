Namespace Logistica

    ''' <summary>
    ''' One history row of a dispatch order: number, reference, date, status, carrier company,
    ''' service, resulting consignment note and box count.
    ''' </summary>
    Public Class PedidoExpedicaoHistorico
        Public Property Numero As Long
        Public Property Referencia As String
        Public Property Data As Date
        Public Property Estado As enumPedidoExpedicaoEstado
        Public Property Empresa As String
        Public Property Servico As String
        Public Property Carta_Porte As String
        Public Property NCaixas As Integer
    End Class

End Namespace
