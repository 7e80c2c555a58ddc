''' <summary>
''' Service type keyed by a single Char, with its description.
''' </summary>
Public Class clsTipo_Servico
    Public Property Tipo As Char
    Public Property Descricao As String
End Class
