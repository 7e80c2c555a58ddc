''' <summary>
''' Servico code and description pair for return labels.
''' </summary>
Public Class clsEtiquetaDevolucao
    Public Property Servico As String
    Public Property Descricao As String
End Class
