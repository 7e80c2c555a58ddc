''' <summary>
''' Decimal volumetric Valor set for a Servico and Cliente pair.
''' </summary>
Public Class clsVolumetriaServico
    Public Property Servico As String
    Public Property Cliente As String
    Public Property Valor As Decimal
End Class
