''' <summary>
''' Links a consignment note, by optional Guid, to a one-byte billing alert code with notes.
''' </summary>
Public Class CartaPorteAlertaFaturacao
    Public Property CartaPorte As Guid?
    Public Property Alerta As Byte
    Public Property Operador As String
    Public Property Observacoes As String
End Class
