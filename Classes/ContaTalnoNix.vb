''' <summary>
''' Holds one outside account's code, username and password.
''' </summary>
Public Class ContaTalnoNix
    Public Property Conta As String
    Public Property AccountCode As String
    Public Property Utilizador As String
    Public Property Password As String
End Class
