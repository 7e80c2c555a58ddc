''' <summary>
''' COD Valor of a Carta_Porte/Serie pair, with an Assinado flag and notes.
''' </summary>
Public Class clsCarta_Porte_CODs
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Valor As Decimal
    Public Property Assinado As Boolean
    Public Property Observacoes As String
End Class
