''' <summary>
''' Maps a Pais to a Zona for a Servico and Cliente pair.
''' </summary>
Public Class clsZonas_Paises
    Public Property Servico As String
    Public Property Pais As String
    Public Property Cliente As String
    Public Property Zona As String
End Class
