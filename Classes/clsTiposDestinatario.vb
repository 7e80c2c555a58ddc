''' <summary>
''' Recipient type keyed by a single Char TipoDestinatario, with its description.
''' </summary>
Public Class clsTiposDestinatario
    Public Property TipoDestinatario As Char
    Public Property Descricao As String
End Class
