''' <summary>
''' Code-and-description pair for a Cargo, the role value that clsUtilizadores also carries.
''' </summary>
Public Class clsCargos
    Public Property Cargo As String
    Public Property Descricao As String
End Class
