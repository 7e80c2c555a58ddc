''' <summary>
''' Name-value setting: a Propriedade key with its Valor kept as text.
''' </summary>
Public Class clsConfiguracao
    Public Property Propriedade As String
    Public Property Valor As String
End Class
