''' <summary>
''' Package type: a Pacote code and its description.
''' </summary>
Public Class clsTipos_Pacote
    Public Property Pacote As String
    Public Property Descricao As String
End Class
