''' <summary>
''' Property bag describing one vehicle: its Matricula, a description, its Filial and an Operacional
''' flag.
''' </summary>
Public Class Viatura
    Public Property Matricula As String
    Public Property Descricao As String
    Public Property Filial As String
    Public Property Operacional As Boolean
End Class
