''' <summary>
''' Search filter for pending items, by type and an optional date range.
''' </summary>
Public Class PesquisaTransTalkPendentes
    Public Property Tipo As String
    Public Property DataInicio As Date?
    Public Property DataFim As Date?
End Class
