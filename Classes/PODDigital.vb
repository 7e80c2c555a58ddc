''' <summary>
''' One digital proof of delivery: the consignment note, a signature string, a URL and the date.
''' </summary>
Public Class PODDigital
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property Assinatura As String
    Public Property URL As String
    Public Property Data As Date
End Class
