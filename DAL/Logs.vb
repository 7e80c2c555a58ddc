''' <summary>
''' Reads and writes operators' audit lines in the Logs table through one shared instance.
''' getOperadorLogs returns one operator's entries with both dates inclusive, sorted by Data and
''' then by ID. The shared Registar stamps each entry with the current local time.
''' </summary>
Public Class Logs
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Logs

    Public Shared Function GetInstance() As Logs
        Return Instancia
    End Function

    Public Function getOperadorLogs(Operador As String, DataInicio As Date, DataFim As Date) As List(Of Log)
        Return ListaDe(Of Log)("SELECT Operador, Data, Descricao FROM Logs WHERE Operador = @Operador AND Data >= @DataInicio AND Data <= @DataFim ORDER BY Data, ID",
                               "Operador", Operador, "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

    ''' <summary>Writes one line of an operator's audit log.</summary>
    Friend Shared Sub Registar(Operador As String, Descricao As String)
        Executar("INSERT INTO Logs (Operador, Data, Descricao) VALUES (@Operador, @Data, @Descricao)", "Operador", Operador, "Data", Now, "Descricao", Descricao)
    End Sub

End Class
