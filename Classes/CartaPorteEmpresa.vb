''' <summary>
''' Maps a consignment note Guid to its number and service at an outside company.
''' </summary>
Public Class CartaPorteEmpresa
    Public Property CartaPorte As Guid
    Public Property Empresa_Externa As String
    Public Property Num_Carta_Porte_Ext As String
    Public Property Servico_Ext As String
End Class
