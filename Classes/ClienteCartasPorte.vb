''' <summary>
''' Groups a client's code and name with a list of its consignment notes.
''' </summary>
Public Class ClienteCartasPorte
    Public Property Cliente As String
    Public Property Nome As String
    Public Property CartasPorte As List(Of clsCartas_Porte)
End Class
