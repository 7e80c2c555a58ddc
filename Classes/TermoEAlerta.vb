''' <summary>
''' A term or alert text, told apart by Tipo, with its version and date.
''' </summary>
Public Class TermoEAlerta
    Public Property Versao As String
    Public Property Tipo As String
    Public Property Texto As String
    Public Property Data As Date?
End Class
