''' <summary>
''' getOperadorLogs passes the operator and date range unchanged to DAL.Logs, leaving range and
''' ordering rules to that layer.
''' </summary>
Public Class Logs
    Inherits bllBase

    Public Shared Function getOperadorLogs(ByVal Operador As String, ByVal DataInicio As Date, ByVal DataFim As Date) As System.Collections.Generic.List(Of Classes.Log)
        Return DAL.Logs.GetInstance.getOperadorLogs(Operador, DataInicio, DataFim)
    End Function

End Class
