''' <summary>
''' Preco row of the Zona_Preco_KG table for a Servico, Zona, Cliente and Pacote.
''' </summary>
Public Class clsZona_Preco_KG
    Public Property Servico As String
    Public Property Zona As String
    Public Property Cliente As String
    Public Property Pacote As String
    Public Property Preco As Decimal
End Class
