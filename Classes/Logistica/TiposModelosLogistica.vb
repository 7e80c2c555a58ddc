Namespace Logistica

    ''' <summary>
    ''' Kinds of logistics file template: inbound boxes (1) or dispatch orders (2).
    ''' </summary>
    Public Enum TiposModelosLogistica
        EntradaCaixas = 1
        PedidosExpedicao = 2
    End Enum

End Namespace
