Namespace Logistica

    ''' <summary>
    ''' Dispatch order status: new is 1, in preparation 2 and dispatched 3; there is no member for
    ''' 0.
    ''' </summary>
    Public Enum enumPedidoExpedicaoEstado
        Novo = 1
        EmPreparacao = 2
        Expedido = 3
    End Enum

End Namespace
