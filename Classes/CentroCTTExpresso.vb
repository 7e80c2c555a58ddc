''' <summary>
''' Names one outside operator centre by code, with its name and address.
''' </summary>
Public Class CentroCTTExpresso
    Public Property Centro As String
    Public Property Nome As String
    Public Property Morada As String
End Class
