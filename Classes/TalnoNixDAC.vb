''' <summary>
''' One DAC record for a consignment note, with its id and date.
''' </summary>
Public Class TalnoNixDAC
    Public Property ID As Guid
    Public Property CartaPorte As String
    Public Property Data As Date
End Class
