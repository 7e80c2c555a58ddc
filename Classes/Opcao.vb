''' <summary>
''' Pairs an option code with its description text.
''' </summary>
Public Class Opcao
    Public Property Opcao As String
    Public Property Descricao As String
End Class
