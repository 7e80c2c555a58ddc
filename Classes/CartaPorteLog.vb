''' <summary>
''' One log entry for a consignment note, identified both by Guid and by series plus integer number.
''' </summary>
Public Class CartaPorteLog
    Public Property ID As Long
    Public Property CartaPorte As Guid
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Data As Date
    Public Property Operador As String
    Public Property Descricao As String
End Class
