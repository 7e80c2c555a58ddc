''' <summary>
''' One general log line: operator, timestamp and description.
''' </summary>
Public Class Log
    Public Property Operador As String
    Public Property Data As Date
    Public Property Descricao As String
End Class
