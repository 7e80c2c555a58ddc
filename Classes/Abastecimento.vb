''' <summary>
''' Records one refuelling of a vehicle by an operator: an optional date, the odometer KMs, fuel and
''' AdBlue litres and costs, and the station number.
''' </summary>
Public Class Abastecimento
    Public Property Viatura As String
    Public Property Operador As String
    Public Property Data As Date?
    Public Property KMs As Integer
    Public Property Valor As Decimal
    Public Property Litros As Decimal
    Public Property ValorAdBlue As Decimal
    Public Property LitrosAdBlue As Decimal
    Public Property Posto As Integer
End Class
