''' <summary>
''' One country in a zone, bounded by a start and an end postal code.
''' </summary>
Public Class ServicoZonaPais
    Public Property Pais As String
    Public Property CodigoPostalInicial As String
    Public Property CodigoPostalFinal As String
End Class
