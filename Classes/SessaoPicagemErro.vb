''' <summary>
''' Reports an error for one barcode scanned in a session.
''' </summary>
Public Class SessaoPicagemErro
    Public Property Sessao As String
    Public Property Barcode As String
    Public Property Erro As String
    Public Property Operador As String
End Class
