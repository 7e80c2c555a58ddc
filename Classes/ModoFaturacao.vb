''' <summary>
''' Pairs a billing mode code with its description.
''' </summary>
Public Class ModoFaturacao
    Public Property ModoFaturacao As String
    Public Property Descricao As String
End Class
