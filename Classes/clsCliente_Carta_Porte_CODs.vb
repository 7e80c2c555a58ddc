''' <summary>
''' COD line as listed for a client: the carta porte keys, client name, date and Valor, an optional
''' Envio Guid and DataEnvio that stay Nothing until set, and an Assinado flag.
''' </summary>
Public Class clsCliente_Carta_Porte_CODs
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Nome As String
    Public Property Data As Date
    Public Property Valor As Decimal
    Public Property Envio As Guid?
    Public Property DataEnvio As Date?
    Public Property Assinado As Boolean
End Class
