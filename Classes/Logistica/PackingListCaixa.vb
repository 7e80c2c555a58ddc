Namespace Logistica

    ''' <summary>
    ''' Summary of one packing list: client, date, closed flag and box count.
    ''' </summary>
    Public Class PackingListCaixa
        Public Property PackingList As String
        Public Property Cliente As String
        Public Property Data As Date
        Public Property Fechada As Boolean
        Public Property NCaixas As Integer
    End Class

End Namespace
