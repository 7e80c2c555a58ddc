''' <summary>
''' Postal code of a country, Pais plus Codigo_Postal, with its Localidade.
''' </summary>
Public Class clsCodigos_Postais
    Public Property Pais As String
    Public Property Codigo_Postal As String
    Public Property Localidade As String
End Class
