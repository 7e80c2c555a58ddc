''' <summary>
''' Status code with description, PDA and Interno flags and an optional TiposIncidencia.
''' </summary>
Public Class clsEstados
    Public Property Estado As String
    Public Property Descricao As String
    Public Property PDA As Boolean
    Public Property Interno As Boolean
    Public Property TipoIncidencia As TiposIncidencia?
End Class
