''' <summary>
''' Zone code with a description and a TipoZona text.
''' </summary>
Public Class clsZonas
    Public Property Zona As String
    Public Property Descricao As String
    Public Property TipoZona As String
End Class
