''' <summary>
''' Pairs a message type code with its description.
''' </summary>
Public Class TransTalkTipo
    Public Property Tipo As String
    Public Property Descricao As String
End Class
