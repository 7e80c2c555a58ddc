''' <summary>
''' Country code and name, with a UE flag.
''' </summary>
Public Class clsPaises
    Public Property Pais As String
    Public Property Nome As String
    Public Property UE As Boolean
End Class
