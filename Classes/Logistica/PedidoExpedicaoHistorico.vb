Namespace Logistica

    Public Class PedidoExpedicaoHistorico
    End Class

End Namespace
