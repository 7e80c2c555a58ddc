''' <summary>
''' Names a fuel station by its integer number.
''' </summary>
Public Class PostoAbastecimento
    Public Property Posto As Integer
    Public Property Nome As String
End Class
