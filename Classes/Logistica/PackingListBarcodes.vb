Namespace Logistica

    Public Class PackingListBarcodes
    End Class

End Namespace
