''' <summary>
''' Web sign-up row with a String ID, identity, contact and address fields, a Particular flag and an
''' optional Data; Entidades.InserirRegisto writes it, and ConverterRegisto sets Convertido once it
''' has been copied to an entity.
''' </summary>
Public Class clsRegisto_Clientes
    Public Property ID As String
    Public Property Nome As String
    Public Property NIF As String
    Public Property Contacto As String
    Public Property Telefone As String
    Public Property Email As String
    Public Property Morada As String
    Public Property Codigo_Postal As String
    Public Property Localidade As String
    Public Property Pais As String
    Public Property Particular As Boolean
    Public Property Data As Date?
    Public Property Convertido As Boolean
End Class
