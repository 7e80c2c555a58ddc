Namespace Logistica

    Public Class clsPedido_Expedicao
    End Class

End Namespace
