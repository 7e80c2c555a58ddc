''' <summary>
''' A recurring job definition: type, description, parameter string, interval in minutes, optional
''' next run time, active flag and operator.
''' </summary>
Public Class TalkSchedule
    Public Property ID As Guid
    Public Property Tipo As String
    Public Property Descricao As String
    Public Property Parametros As String
    Public Property IntervaloMinutos As Integer
    Public Property ProximaExecucao As Date?
    Public Property Ativo As Boolean
    Public Property Operador As String
End Class
