''' <summary>
''' Lists the weight steps used for one service and package type.
''' </summary>
Public Class ServicoPacotesPesos
    Public Property ServicoPacote As Long
    Public Property Servico As String
    Public Property Pacote As String
    Public Property Pesos As List(Of Decimal)
End Class
