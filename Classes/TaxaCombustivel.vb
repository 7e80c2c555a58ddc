''' <summary>
''' Fuel surcharge rate for one service from a given date.
''' </summary>
Public Class TaxaCombustivel
    Public Property Data As Date
    Public Property Servico As String
    Public Property Taxa As Decimal
End Class
