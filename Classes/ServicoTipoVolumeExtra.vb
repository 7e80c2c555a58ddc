''' <summary>
''' The extra charge a client pays for one package type in a service.
''' </summary>
Public Class ServicoTipoVolumeExtra
    Public Property Cliente As String
    Public Property Servico As String
    Public Property Pacote As String
    Public Property Valor As Decimal
End Class
