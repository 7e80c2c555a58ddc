''' <summary>
''' Maps a postal code to a carrier agency, with the update date.
''' </summary>
Public Class EnvialiaCodigoPostalAgencia
    Public Property CodigoPostal As String
    Public Property Agencia As String
    Public Property DataAtualizacao As Date
End Class
