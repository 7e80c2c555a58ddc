''' <summary>
''' One status entry for a Carta_Porte/Serie pair, keyed by a Long ID, with status code, timestamp,
''' notes, operator and a Validacao text.
''' </summary>
Public Class clsCP_Estados
    Public Property ID As Long
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Estado As String
    Public Property Data As Date
    Public Property Observacoes As String
    Public Property Operador As String
    Public Property Validacao As String
End Class
