''' <summary>
''' Holds one outside carrier account's agency, client code and password.
''' </summary>
Public Class ContaEnvialia
    Public Property Conta As String
    Public Property Agencia As String
    Public Property CodigoCliente As String
    Public Property Password As String
End Class
