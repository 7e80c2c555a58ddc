''' <summary>
''' One meeting, optionally tied by Guid to an entity and a salesperson, with date, type, method,
''' notes and operator.
''' </summary>
Public Class Reuniao
    Public Property ID As Guid
    Public Property Entidade As Guid?
    Public Property Comercial As Guid?
    Public Property Data As Date
    Public Property Tipo As String
    Public Property Metodo As String
    Public Property Observacoes As String
    Public Property Operador As String
End Class
