''' <summary>
''' Groups the scanned parcels of one collected consignment note, with client, status, a date and a
''' start-to-end date range.
''' </summary>
Public Class CartaPorteRecolhida
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Volumes As List(Of CartaPorteRecolhidaPacote)
    Public Property Estado As String
    Public Property Data As Date
    Public Property DataInicial As Date
    Public Property DataFinal As Date
End Class
