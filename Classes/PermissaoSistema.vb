''' <summary>
''' Pairs a numeric system permission with its description.
''' </summary>
Public Class PermissaoSistema
    Public Property Permissao As Integer
    Public Property Descricao As String
End Class
