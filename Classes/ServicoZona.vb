''' <summary>
''' One zone of a service, with its type and the countries and postal code ranges it covers.
''' </summary>
Public Class ServicoZona
    Public Property ServicoZona As Long
    Public Property Servico As String
    Public Property Zona As String
    Public Property Tipo As String
    Public Property Paises As List(Of ServicoZonaPais)
End Class
