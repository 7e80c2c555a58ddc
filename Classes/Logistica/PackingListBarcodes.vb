Namespace Logistica

    ''' <summary>
    ''' A packing list with its barcodes; the list starts empty, not Nothing.
    ''' </summary>
    Public Class PackingListBarcodes
        Public Property PackingList As String
        Public Property Barcodes As New List(Of String)
    End Class

End Namespace
