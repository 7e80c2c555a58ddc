''' <summary>
''' Maps a postal code, split into prefix and suffix, to a branch, with route, head-office and
''' active flags.
''' </summary>
Public Class CodigoPostalInterno
    Public Property Prefixo As String
    Public Property Sufixo As String
    Public Property Filial As String
    Public Property RotaES As Boolean
    Public Property GeralSede As Boolean
    Public Property Ativo As Boolean
End Class
