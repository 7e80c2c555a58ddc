''' <summary>
''' One outside carrier account number with its description.
''' </summary>
Public Class UPS_Conta
    Public Property Conta As String
    Public Property Descricao As String
End Class
