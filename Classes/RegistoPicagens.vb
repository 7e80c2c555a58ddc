''' <summary>
''' Groups the collected consignment notes scanned on one day.
''' </summary>
Public Class RegistoPicagens
    Public Property Dia As Date
    Public Property CartasPorte As List(Of CartaPorteRecolhida)
End Class
