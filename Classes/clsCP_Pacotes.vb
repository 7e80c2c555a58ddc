''' <summary>
''' One package of a Carta_Porte/Serie pair, numbered by Id_Pacote, with its type, the Peso and
''' PesoV weights, three Decimal dimensions and a BarCode string.
''' </summary>
Public Class clsCP_Pacotes
    Public Property Carta_Porte As Integer
    Public Property Serie As String
    Public Property Id_Pacote As Short
    Public Property Descricao As String
    Public Property Tipo_Pacote As String
    Public Property Peso As Decimal
    Public Property PesoV As Decimal
    Public Property Altura As Decimal
    Public Property Largura As Decimal
    Public Property Comprimento As Decimal
    Public Property BarCode As String
End Class
