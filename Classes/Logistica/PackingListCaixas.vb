Namespace Logistica

    Public Class PackingListCaixas
    End Class

End Namespace
