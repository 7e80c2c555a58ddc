''' <summary>
''' IVA rule keyed by a one-character Codigo, with a description and a Decimal Taxa.
''' </summary>
Public Class clsRegras_Iva
    Public Property Codigo As Char
    Public Property Descricao As String
    Public Property Taxa As Decimal
End Class
