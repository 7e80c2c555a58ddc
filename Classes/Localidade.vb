''' <summary>
''' Wraps one locality name as a single string property.
''' </summary>
Public Class Localidade
    Public Property Localidade As String
End Class
