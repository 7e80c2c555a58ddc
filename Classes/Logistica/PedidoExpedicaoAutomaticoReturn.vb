Namespace Logistica

    ''' <summary>
    ''' Result of automatic creation: the order number and any error messages.
    ''' </summary>
    Public Class PedidoExpedicaoAutomaticoReturn
        Public Property Numero As Long
        Public Property Erros As New List(Of String)
    End Class

End Namespace
