''' <summary>
''' One file attached to an entity: its name, storage path and optional date.
''' </summary>
Public Class EntidadeAnexo
    Public Property ID As Guid
    Public Property Entidade As Guid?
    Public Property Nome As String
    Public Property Caminho As String
    Public Property Data As Date?
End Class
