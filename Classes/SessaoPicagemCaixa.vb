''' <summary>
''' Adds one scanned barcode for a consignment note to a session.
''' </summary>
Public Class SessaoPicagemCaixa
    Public Property Sessao As String
    Public Property CartaPorte As String
    Public Property Barcode As String
    Public Property Operador As String
End Class
