''' <summary>
''' One holiday date with its description.
''' </summary>
Public Class Feriado
    Public Property Data As Date
    Public Property Descricao As String
End Class
