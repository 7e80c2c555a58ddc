''' <summary>
''' One run of a job: type and parameters, an optional schedule Guid, the planned time, optional
''' start and end times, success flag, result text, archived flag and operator.
''' </summary>
Public Class Task
    Public Property ID As Guid
    Public Property Tipo As String
    Public Property Parametros As String
    Public Property Schedule As Guid?
    Public Property DataAgendada As Date
    Public Property DataInicio As Date?
    Public Property DataFim As Date?
    Public Property Sucesso As Boolean
    Public Property Resultado As String
    Public Property Arquivada As Boolean
    Public Property Operador As String
End Class
