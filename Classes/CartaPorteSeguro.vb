''' <summary>
''' Insurance record of one consignment note, found both by series plus integer number and by number
''' as text, with goods type, description and value. The insured and charged amounts are nullable,
''' so Nothing means not set, which differs from zero.
''' </summary>
Public Class CartaPorteSeguro
    Public Property Serie As String
    Public Property Carta_Porte As Integer
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Data As Date
    Public Property Tipo_Mercadoria_Seguro As String
    Public Property Descricao_Mercadoria_Seguro As String
    Public Property Valor_Mercadoria As Decimal
    Public Property ValorSeguro As Decimal?
    Public Property ValorSeguroCobrar As Decimal?
    Public Property Estado_Seguro As String
End Class
