''' <summary>
''' Code-and-description pair whose code property has the same name as the class, Zona.
''' </summary>
Public Class Zona
    Public Property Zona As String
    Public Property Descricao As String
End Class
