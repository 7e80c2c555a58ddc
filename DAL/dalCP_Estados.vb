''' <summary>
''' Reads and writes the status events of waybills, the CP_Estados rows, each tied to its waybill by
''' the pair Carta_Porte and Serie. One instance is built once in Instancia and GetInstance returns
''' it on every call. Each query goes through dalBase's Executar, ListaDe, FichaDe or Tabela.
''' Parameters are given either as name/value pairs or taken from an object. Event lists are sorted
''' by Data and then ID, so events with the same Data fall back to ID order.
''' </summary>
Public Class dalCP_Estados
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCP_Estados

    Public Shared Function GetInstance() As dalCP_Estados
        Return Instancia
    End Function

    ''' <summary>
    ''' Matches one event by waybill number, series, state name and exact Data. Ficha and Eliminar
    ''' share it, so the Data passed must equal the stored value, not just fall on the same day.
    ''' </summary>
    Private Const Chave = "Carta_Porte = @Carta_Porte AND Serie = @Serie AND Estado = @Estado AND Data = @Data"

    Public Sub Inserir(umCP_Estado As clsCP_Estados)
        Executar("INSERT INTO CP_Estados (Carta_Porte, Serie, Estado, Data, Observacoes, Operador, Validacao) " &
                 "VALUES (@Carta_Porte, @Serie, @Estado, @Data, @Observacoes, @Operador, @Validacao)", umCP_Estado)
    End Sub

    ''' <summary>Deletes the event and writes the deletion to the operator's audit log.</summary>
    Public Sub Eliminar(Carta_Porte As Integer, Serie As String, Estado As String, data As Date, Operador As String)
        EmTransacao(Sub()
                        Executar("DELETE FROM CP_Estados WHERE " & Chave, "Carta_Porte", Carta_Porte, "Serie", Serie, "Estado", Estado, "Data", data)
                        ' The log text prints the date to the second and joins series and number
                        ' with no separator: Serie "A" and Carta_Porte 15 give "A15".
                        Logs.Registar(Operador, $"Eliminou o estado {Estado} de {data:yyyy-MM-dd HH:mm:ss} da carta de porte {Serie}{Carta_Porte}")
                    End Sub)
    End Sub

    Public Sub Alterar(umCP_Estado As clsCP_Estados)
        ' The row is found by ID, not by Chave, so every key column, Estado and Data included, can
        ' be rewritten.
        Executar("UPDATE CP_Estados SET Carta_Porte = @Carta_Porte, Serie = @Serie, Estado = @Estado, Data = @Data, Observacoes = @Observacoes, " &
                 "Operador = @Operador, Validacao = @Validacao WHERE ID = @ID", umCP_Estado)
    End Sub

    Public Function Lista(Carta_Porte As Integer, Serie As String) As List(Of clsCP_Estados)
        Return ListaDe(Of clsCP_Estados)("SELECT * FROM CP_Estados WHERE Carta_Porte = @Carta_Porte AND Serie = @Serie ORDER BY Data, ID", "Carta_Porte", Carta_Porte, "Serie", Serie)
    End Function

    Public Function Tracking(Carta_Porte As Integer, Serie As String, Validacao As String) As List(Of clsCP_Estados)
        ' The EXISTS subquery does not refer to the outer row, so the result is all or nothing. If
        ' any event of the waybill carries this Validacao, every event is returned; otherwise the
        ' list is empty.
        Return ListaDe(Of clsCP_Estados)("SELECT * FROM CP_Estados WHERE Carta_Porte = @Carta_Porte AND Serie = @Serie AND EXISTS " &
            "(SELECT 1 FROM CP_Estados v WHERE v.Carta_Porte = @Carta_Porte AND v.Serie = @Serie AND v.Validacao = @Validacao) ORDER BY Data, ID",
            "Carta_Porte", Carta_Porte, "Serie", Serie, "Validacao", Validacao)
    End Function

    Public Function Tracking(Carta_Porte As String, Cliente As String) As List(Of clsCP_Estados)
        Return ListaDe(Of clsCP_Estados)("SELECT e.* FROM CP_Estados e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie " &
            "WHERE c.CartaPorte = @Carta_Porte AND c.Cliente = @Cliente ORDER BY e.Data, e.ID", "Carta_Porte", Carta_Porte, "Cliente", Cliente)
    End Function

    Public Function Ficha(Carta_Porte As Integer, Serie As String, Estado As String, data As Date) As clsCP_Estados
        Return FichaDe(Of clsCP_Estados)("SELECT * FROM CP_Estados WHERE " & Chave, "Carta_Porte", Carta_Porte, "Serie", Serie, "Estado", Estado, "Data", data)
    End Function

    Public Function ListaPorNotificar(Cliente As String) As List(Of NotificacaoEstado)
        ' Lists, per event, the client's events whose ID is not yet in CP_Estados_Notificados.
        ' RegistarNotificacao adds those IDs, and from then on the events stop being listed.
        Return ListaDe(Of NotificacaoEstado)("SELECT e.ID, e.Carta_Porte, e.Serie, c.CartaPorte, e.Estado, e.Data, e.Observacoes FROM CP_Estados e " &
            "JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie WHERE c.Cliente = @Cliente " &
            "AND e.ID NOT IN (SELECT ID FROM CP_Estados_Notificados) ORDER BY e.Data, e.ID", "Cliente", Cliente)
    End Function

    Public Sub RegistarNotificacao(Estados As List(Of Long))
        ' Only IDs still present in CP_Estados are inserted, all with the same time. INSERT OR
        ' IGNORE skips a row that would break a unique constraint instead of failing.
        Executar("INSERT OR IGNORE INTO CP_Estados_Notificados (ID, Data) SELECT ID, @Agora FROM CP_Estados WHERE ID IN (@Estados)", "Agora", Now, "Estados", Estados)
    End Sub

    ''' <summary>The status events of the waybill with this ID.</summary>
    Public Function Ver_Estados_ID(ID As String) As DataTable
        Return Tabela("SELECT e.* FROM CP_Estados e JOIN Cartas_Porte c ON c.Carta_Porte = e.Carta_Porte AND c.Serie = e.Serie " &
            "WHERE c.ID = @ID ORDER BY e.Data, e.ID", "ID", Guid.Parse(ID))
    End Function

End Class
