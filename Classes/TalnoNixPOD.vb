''' <summary>
''' One POD record for a consignment note, with its date and receiver name.
''' </summary>
Public Class TalnoNixPOD
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property Data As Date
    Public Property Recetor As String
End Class
