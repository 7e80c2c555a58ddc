''' <summary>
''' Pairs a Short complaint type number with its description.
''' </summary>
Public Class TipoReclamacao
    Public Property Tipo As Short
    Public Property Descricao As String
End Class
