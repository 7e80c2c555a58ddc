''' <summary>
''' Pairs a zone type code with its description.
''' </summary>
Public Class TipoZona
    Public Property TipoZona As String
    Public Property Descricao As String
End Class
