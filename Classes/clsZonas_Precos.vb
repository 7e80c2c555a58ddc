''' <summary>
''' Preco at a given Peso for a Servico, Zona, Cliente and Pacote, matching the Zonas_Precos table's
''' columns.
''' </summary>
Public Class clsZonas_Precos
    Public Property Servico As String
    Public Property Zona As String
    Public Property Cliente As String
    Public Property Pacote As String
    Public Property Peso As Decimal
    Public Property Preco As Decimal
End Class
