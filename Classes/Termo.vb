''' <summary>
''' One version of terms text with an optional date.
''' </summary>
Public Class Termo
    Public Property Versao As String
    Public Property Texto As String
    Public Property Data As Date?
End Class
