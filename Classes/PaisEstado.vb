''' <summary>
''' Names one state or region within a country code.
''' </summary>
Public Class PaisEstado
    Public Property Pais As String
    Public Property Estado As String
    Public Property Nome As String
End Class
