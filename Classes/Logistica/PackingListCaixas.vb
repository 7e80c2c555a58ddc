Namespace Logistica

    ''' <summary>
    ''' A packing list with its locators and box counts; the list starts empty.
    ''' </summary>
    Public Class PackingListCaixas
        Public Property PackingList As String
        Public Property Localizadores As New List(Of clsLocalizadorNCaixas)
    End Class

End Namespace
