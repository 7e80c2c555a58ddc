''' <summary>
''' One carrier agency code with its name and last update date.
''' </summary>
Public Class EnvialiaAgencia
    Public Property Agencia As String
    Public Property Nome As String
    Public Property DataAtualizacao As Date
End Class
