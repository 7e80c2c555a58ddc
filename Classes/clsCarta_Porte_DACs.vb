''' <summary>
''' DAC record of a Carta_Porte/Serie pair, holding an Assinado flag, a URL and notes.
''' </summary>
Public Class clsCarta_Porte_DACs
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property Assinado As Boolean
    Public Property URL As String
    Public Property Observacoes As String
End Class
