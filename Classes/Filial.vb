''' <summary>
''' A branch with its code, name, main address and centre address.
''' </summary>
Public Class Filial
    Public Property Filial As String
    Public Property Nome As String
    Public Property Morada As clsMorada
    Public Property Centro As clsMorada
End Class
