''' <summary>
''' Moves a pickup, by Guid, to another courier and branch.
''' </summary>
Public Class RecolhaTransferencia
    Public Property Recolha As Guid
    Public Property Estafeta As String
    Public Property Filial As String
    Public Property Operador As String
End Class
