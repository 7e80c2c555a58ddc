''' <summary>
''' Maps a numeric branch to the name of its database.
''' </summary>
Public Class DataBaseFicha
    Public Property Filial As Integer
    Public Property BaseDados As String
End Class
