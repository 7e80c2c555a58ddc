''' <summary>
''' One extra charge type: its code, description and decimal value.
''' </summary>
Public Class Extras
    Public Property Extra As String
    Public Property Descricao As String
    Public Property Valor As Decimal
End Class
