''' <summary>One price of a table: by zone, package type and weight step (Peso), or per kg above the last step.</summary>
Public Class ServicoPrecoPeso
    Public Property Zona As String
    Public Property Pacote As String
    Public Property Peso As Decimal
    Public Property Preco As Decimal
End Class
