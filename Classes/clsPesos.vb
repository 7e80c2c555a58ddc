''' <summary>
''' Decimal Peso with a description, for a Servico and Pacote pair.
''' </summary>
Public Class clsPesos
    Public Property Servico As String
    Public Property Pacote As String
    Public Property Peso As Decimal
    Public Property Descricao As String
End Class
