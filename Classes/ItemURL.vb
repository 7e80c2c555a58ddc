''' <summary>
''' Links a consignment note to a URL, with the date.
''' </summary>
Public Class ItemURL
    Public Property CartaPorte As String
    Public Property URL As String
    Public Property Data As Date
End Class
