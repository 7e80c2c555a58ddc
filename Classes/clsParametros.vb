''' <summary>
''' The two folder paths PastaAnexos and PastaTabelas, kept as text.
''' </summary>
Public Class clsParametros
    Public Property PastaAnexos As String
    Public Property PastaTabelas As String
End Class
