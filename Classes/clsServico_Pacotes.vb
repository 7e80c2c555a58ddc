''' <summary>
''' Servico with a Pacotes text and an Ativo flag.
''' </summary>
Public Class clsServico_Pacotes
    Public Property Servico As String
    Public Property Pacotes As String
    Public Property Ativo As Boolean
End Class
