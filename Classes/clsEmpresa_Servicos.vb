''' <summary>
''' Servico offered by an Empresa, with its description and a Seguimento flag.
''' </summary>
Public Class clsEmpresa_Servicos
    Public Property Empresa As String
    Public Property Servico As String
    Public Property Descricao As String
    Public Property Seguimento As Boolean
End Class
