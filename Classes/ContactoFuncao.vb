''' <summary>
''' Pairs a contact role code with its description text.
''' </summary>
Public Class ContactoFuncao
    Public Property Funcao As String
    Public Property Descricao As String
End Class
