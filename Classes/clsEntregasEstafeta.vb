''' <summary>
''' Delivery of a CartaPorte assigned to an Estafeta on a Data, with an Entregue flag, notes and the
''' recipient's name, address line, postal code and city.
''' </summary>
Public Class clsEntregasEstafeta
    Public Property CartaPorte As String
    Public Property Estafeta As String
    Public Property Data As Date
    Public Property Entregue As Boolean
    Public Property Observacoes As String
    Public Property NomeDestinatario As String
    Public Property Morada1Destinatario As String
    Public Property CodigoPostalDestinatario As String
    Public Property CidadeDestinatario As String
End Class
