''' <summary>
''' One client's survey answer with an optional date.
''' </summary>
Public Class RespostaInquerito
    Public Property Cliente As String
    Public Property Resposta As String
    Public Property Data As Date?
End Class
