''' <summary>
''' Maps a country and postal code to an outside agency and route, with the update date.
''' </summary>
Public Class TransportaRouting
    Public Property Pais As String
    Public Property CodigoPostal As String
    Public Property Agencia As String
    Public Property Rota As String
    Public Property DataAtualizacao As Date
End Class
