''' <summary>
''' A route code with its description, its branch, and whether it serves pickups or deliveries.
''' </summary>
Public Class Rota
    Public Property Rota As String
    Public Property Descricao As String
    Public Property Tipo As RotaTipos
    Public Property Filial As String
End Class
