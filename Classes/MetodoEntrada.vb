''' <summary>
''' Pairs an entry method code with its description.
''' </summary>
Public Class MetodoEntrada
    Public Property Codigo As String
    Public Property Descricao As String
End Class
