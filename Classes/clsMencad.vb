''' <summary>
''' Description attached to a Pais and Codigo_Postal pair.
''' </summary>
Public Class clsMencad
    Public Property Pais As String
    Public Property Codigo_Postal As String
    Public Property Descricao As String
End Class
