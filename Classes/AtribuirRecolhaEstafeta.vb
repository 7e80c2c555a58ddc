''' <summary>
''' Asks for a pickup, given by its optional Guid, to be assigned to a courier and route, possibly
''' as the default.
''' </summary>
Public Class AtribuirRecolhaEstafeta
    Public Property Recolha As Guid?
    Public Property Estafeta As String
    Public Property Rota As String
    Public Property PorDefeito As Boolean
    Public Property Operador As String
End Class
