''' <summary>
''' Address and contact fields with an optional Guid Morada; Entidades fills these from
''' Entidades_Moradas rows and saves them through GravarMorada.
''' </summary>
Public Class clsMorada
    Public Property Morada As Guid?
    Public Property Nome As String
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property Morada1 As String
    Public Property Morada2 As String
    Public Property CodigoPostal As String
    Public Property Cidade As String
    Public Property Pais As String
    Public Property Estado As String
    Public Property Email As String
End Class
