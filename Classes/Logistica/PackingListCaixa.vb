Namespace Logistica

    Public Class PackingListCaixa
    End Class

End Namespace
