''' <summary>
''' Shows a client awaiting verification by code and name, with a number.
''' </summary>
Public Class ClientesPorVerificar
    Public Property Cliente As String
    Public Property Nome As String
    Public Property Numero As Integer
End Class
