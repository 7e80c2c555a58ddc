''' <summary>
''' One typed and described address attached to an entity by Guid.
''' </summary>
Public Class EntidadeMorada
    Public Property ID As Guid
    Public Property Entidade As Guid
    Public Property Tipo As String
    Public Property Descricao As String
    Public Property Morada As clsMorada
End Class
