''' <summary>
''' Saved address of a Cliente, keyed by the Guid ID_Endereco plus a Codigo, with name, one address
''' line, postal code, city, country, USA_Estado and phone.
''' </summary>
Public Class clsEnderecos
    Public Property ID_Endereco As Guid
    Public Property Codigo As String
    Public Property Cliente As String
    Public Property Nome As String
    Public Property Morada1 As String
    Public Property CodigoPostal As String
    Public Property Cidade As String
    Public Property Pais As String
    Public Property USA_Estado As String
    Public Property Telefone As String
End Class
