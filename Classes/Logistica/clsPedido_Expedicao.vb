Namespace Logistica

    ''' <summary>
    ''' Full dispatch order: Guid and number, client record, reference, delivery address, locators
    ''' with box counts, carrier company, service, status, creation date, notes and operator.
    ''' </summary>
    Public Class clsPedido_Expedicao
        Public Property Pedido_Expedicao As Guid
        Public Property Numero As Long
        Public Property Cliente As Classes.clsUtilizadores
        Public Property Referencia As String
        Public Property Morada As Classes.clsMorada
        ''' <summary>
        ''' Unlike the automatic input type, this list is not created here and starts as Nothing.
        ''' </summary>
        Public Property LocalizadorNCaixas As List(Of clsLocalizadorNCaixas)
        Public Property Empresa As String
        Public Property Servico As String
        Public Property Estado As enumPedidoExpedicaoEstado
        Public Property Data As Date
        Public Property Observacoes As String
        Public Property Operador As String
        ''' <summary>
        ''' Both dates are nullable, so Nothing means finalizing or sending has not been recorded.
        ''' </summary>
        Public Property DataFinalizacao As Date?
        Public Property DataEnvio As Date?
    End Class

End Namespace
