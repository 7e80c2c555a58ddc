''' <summary>
''' Serie code and description; Serie pairs with Carta_Porte numbers in the carta porte classes.
''' </summary>
Public Class clsSeries
    Public Property Serie As String
    Public Property Descricao As String
End Class
