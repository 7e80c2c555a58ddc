''' <summary>
''' Pairs a consignment note, given as text, with a status string.
''' </summary>
Public Class CartaPorteEstado
    Public Property CartaPorte As String
    Public Property Estado As String
End Class
