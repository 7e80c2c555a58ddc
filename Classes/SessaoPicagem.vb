''' <summary>
''' A scanning session: company, branch, operator, date and closed flag, with its scans, whose list
''' starts empty rather than Nothing.
''' </summary>
Public Class SessaoPicagem
    Public Property Sessao As String
    Public Property Empresa As String
    Public Property Filial As String
    Public Property Operador As String
    Public Property Data As Date
    Public Property Fechada As Boolean
    Public Property Leituras As New List(Of Picagem)
End Class
