''' <summary>
''' Pairs an address type code with its description.
''' </summary>
Public Class TipoMorada
    Public Property Tipo As String
    Public Property Descricao As String
End Class
