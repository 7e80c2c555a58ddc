Namespace Logistica

    ''' <summary>
    ''' Input for creating a dispatch order automatically: client, reference, delivery address,
    ''' locators with box counts, carrier company, service and notes.
    ''' </summary>
    Public Class PedidoExpedicaoAutomatico
        Public Property Cliente As String
        Public Property Referencia As String
        Public Property Morada As Classes.clsMorada
        ''' <summary>
        ''' Starts as an empty list, while Morada starts as Nothing.
        ''' </summary>
        Public Property LocalizadorNCaixas As New List(Of clsLocalizadorNCaixas)
        Public Property Empresa As String
        Public Property Servico As String
        Public Property Observacoes As String
    End Class

End Namespace
