''' <summary>
''' A lighter summary of an entity for lists: identity, type, status, business area, active flag and
''' main contact details. Unlike Entidade, Ativo has no default here, so it starts False.
''' </summary>
Public Class EntidadeLista
    Public Property ID As Guid
    Public Property Codigo As String
    Public Property Nome As String
    Public Property Tipo As TiposEntidade
    Public Property Situacao As String
    Public Property AreaNegocio As String
    Public Property Ativo As Boolean
    Public Property Localidade As String
    Public Property Telefone As String
    Public Property Email As String
End Class
