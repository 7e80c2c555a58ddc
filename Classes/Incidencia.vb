''' <summary>
''' Pairs an incident status code with its description.
''' </summary>
Public Class Incidencia
    Public Property Estado As String
    Public Property Descricao As String
End Class
