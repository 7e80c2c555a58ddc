''' <summary>
''' Insurance entry of a CartaPorte for a client on a Data: goods type and description, insured
''' value, an optional value to charge, and a status.
''' </summary>
Public Class clsHistoricoSeguro
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Data As Date
    Public Property Tipo_Mercadoria_Seguro As String
    Public Property Descricao_Mercadoria_Seguro As String
    Public Property ValorSeguro As Decimal
    Public Property ValorSeguroCobrar As Decimal?
    Public Property Estado_Seguro As String
End Class
