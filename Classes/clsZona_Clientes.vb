''' <summary>
''' Zona assigned to a Cliente for one Servico.
''' </summary>
Public Class clsZona_Clientes
    Public Property Servico As String
    Public Property Cliente As String
    Public Property Zona As String
End Class
