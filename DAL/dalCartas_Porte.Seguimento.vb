Partial Public Class dalCartas_Porte

    ''' <summary>
    ''' Key of a waybill: series plus integer number. It is used on Cartas_Porte and on the child
    ''' tables that carry the same two columns. It names no table alias.
    ''' </summary>
    Private Const DaCarta As String = "Serie = @Serie AND Carta_Porte = @Carta_Porte"
    Private Const DoAWB As String = "(c.CartaPorte = @AWB OR c.Num_Carta_Porte_Ext = @AWB)"
    Private Const DaEmpresa As String = "(IFNULL(@Empresa, '') = '' OR s.Empresa = @Empresa)"
    ''' <summary>
    ''' Shared FROM clause. The left joins keep a waybill even with no matching user (u) or service
    ''' (s) row, and they add the client's name and the service's company. Both ends carry spaces,
    ''' so it can sit between a column list and further joins.
    ''' </summary>
    Private Const ComCliente As String = " FROM Cartas_Porte c LEFT JOIN Utilizadores u ON u.Username = c.Cliente LEFT JOIN Servicos s ON s.Servico = c.Servico "
    ''' <summary>
    ''' Holds while no CP_Faturacao row has the waybill's ID. RegistarFaturacao writes those rows,
    ''' so a waybill leaves the billing lists once it is marked.
    ''' </summary>
    Private Const NaoFaturada As String = "NOT EXISTS (SELECT 1 FROM CP_Faturacao f WHERE f.ID = c.ID)"
    ''' <summary>
    ''' Columns for the history reports. The text ends in WHERE, so each caller appends its
    ''' condition and ORDER BY.
    ''' </summary>
    Private Const Historia As String = "SELECT c.CartaPorte, c.Data, c.Cliente, c.ReferenciaCliente, c.Servico, c.NomeDestinatario, c.CidadeDestinatario, " &
        "c.PaisDestinatario, c.Total_Pacotes, c.Total_Kgs, c.Contra_Reembolso, c.Valor, c.Estado FROM Cartas_Porte c WHERE "
    ''' <summary>
    ''' Guide columns, ending at FROM. Callers append either "Cartas_Porte c" or the Entregas join,
    ''' and either one supplies the alias c.
    ''' </summary>
    Private Const Guia As String = "SELECT c.CartaPorte, c.Cliente, c.NomeDestinatario, c.Morada1Destinatario, c.CodigoPostalDestinatario, " &
        "c.CidadeDestinatario, c.TelefoneDestinatario, c.Total_Pacotes, c.Total_Kgs, c.AccessPointID FROM "
    ''' <summary>
    ''' Follow-up listing: the waybill, its client's name and its CP_Seguimento row. IFNULL turns
    ''' the three flags into 0 for waybills with no follow-up row. The text ends in WHERE.
    ''' </summary>
    Private Const Seguimento As String = "SELECT c.ID, c.CartaPorte, c.Cliente, u.Nome, c.Data, c.Servico, c.Estado, c.NomeDestinatario, " &
        "c.CidadeDestinatario, c.PaisDestinatario, g.Observacoes, IFNULL(g.ErroFaturacao, 0) AS ErroFaturacao, " &
        "IFNULL(g.AcompanhamentoManual, 0) AS AcompanhamentoManual, IFNULL(g.EnvioUrgente, 0) AS EnvioUrgente" & ComCliente &
        "LEFT JOIN CP_Seguimento g ON g.CartaPorte = c.ID WHERE "
    Private Const EmSeguimento As String = "c.Estado NOT IN ('Aberta', 'Anulada', 'Entregue') AND (IFNULL(@Servico, '') = '' OR c.Servico = @Servico) " &
        "AND (@Datas = 0 OR date(c.Data) BETWEEN date(@Data_Inicio) AND date(@Data_Fim))"
    ''' <summary>
    ''' The pickup-wait list and its count both use this one text.
    ''' </summary>
    Private Const EsperaLevantamento As String = "Espera Levantamento"

    ''' <summary>The condition that a scan or measure (alias a) read the waybill c: its number or one of its packages' barcodes.</summary>
    Private Shared Function Lido(a As String) As String
        ' The IN subquery lets a scan of any package barcode count for the whole waybill. Each
        ' scan row joins once for every waybill it matches.
        Return $"({a}.BarCode = c.CartaPorte OR {a}.BarCode IN (SELECT k.BarCode FROM CP_Pacotes k WHERE k.Serie = c.Serie AND k.Carta_Porte = c.Carta_Porte))"
    End Function

    Private Shared Function Valores(ParamArray pares As Object()) As Object()
        ' Returns the ParamArray as an array, so fixed name/value pairs can be concatenated with a
        ' caller's own ParamArray.
        Return pares
    End Function

    ''' <summary>Writes a line of the change log of the waybills that match the condition.</summary>
    Private Shared Sub RegistarLog(Condicao As String, Operador As String, Descricao As String, ParamArray args As Object())
        ' INSERT ... SELECT writes one log row per waybill matching Condicao, and none when
        ' nothing matches. ID, Serie and Carta_Porte come from the waybill itself. The pairs
        ' Agora, Operador and Descricao come first; args, whether pairs or an object, supply the
        ' condition's own parameters.
        Executar("INSERT INTO CartaPorteLog (CartaPorte, Serie, Carta_Porte, Data, Operador, Descricao) " &
                 "SELECT ID, Serie, Carta_Porte, @Agora, @Operador, @Descricao FROM Cartas_Porte WHERE " & Condicao,
                 Valores("Agora", Now, "Operador", Operador, "Descricao", Descricao).Concat(args).ToArray())
    End Sub

    ''' <summary>Gives the waybills that match the condition a new state: a status event and the state on the waybill.</summary>
    Private Shared Sub NovoEstado(Condicao As String, Estado As String, Observacoes As String, Operador As String, Data As Date, Validacao As String, ParamArray args As Object())
        ' One array feeds both statements, so the condition's parameters and the five event values
        ' are bound the same way in each.
        Dim todos = Valores("Estado", Estado, "Observacoes", Observacoes, "Operador", Operador, "Data", Data, "Validacao", Validacao).Concat(args).ToArray()
        EmTransacao(Sub()
                        ' The event is inserted before the state changes because Condicao may test
                        ' the current state. In Fechar_Dia it contains Estado = 'Aberta'; after
                        ' the UPDATE that would match nothing and no event would be written. One
                        ' event row is made per matching waybill.
                        Executar("INSERT INTO CP_Estados (Carta_Porte, Serie, Estado, Data, Observacoes, Operador, Validacao) " &
                                 "SELECT Carta_Porte, Serie, @Estado, @Data, @Observacoes, @Operador, @Validacao FROM Cartas_Porte WHERE " & Condicao, todos)
                        ' The waybill's Estado takes the new state even when Data is older than
                        ' its other events, so it reflects the last call, not the latest date.
                        Executar("UPDATE Cartas_Porte SET Estado = @Estado WHERE " & Condicao, todos)
                    End Sub)
    End Sub

#Region "Waybill, states, history"

    ''' <summary>The destination branch: the branch of the internal postcode (prefix, and suffix when one matches) of the recipient.</summary>
    Public Sub getFilial(ByRef umaCarta_Porte As clsCartas_Porte)
        ' Looks for active CodigosPostaisInternos rows whose prefix equals the first four
        ' characters of the recipient postcode. Ordering by the suffix test DESC puts an exact
        ' suffix match first. For "1000-123" the prefix is "1000" and the suffix "123": a row with
        ' suffix "123" wins, otherwise any active "1000" row is taken.
        umaCarta_Porte.FilialDestino = CStr(Escalar("SELECT Filial FROM CodigosPostaisInternos WHERE Ativo = 1 AND Prefixo = substr(@CodigoPostalDestinatario, 1, 4) " &
                                                    "ORDER BY Sufixo = substr(@CodigoPostalDestinatario, 6) DESC LIMIT 1", umaCarta_Porte))
    End Sub

    Public Sub Eliminar(Carta_Porte As Integer, Serie As String)
        EmTransacao(Sub()
                        ' Labels go first because they are found through the waybill's ID in
                        ' Cartas_Porte; once that row is deleted, this subquery finds nothing.
                        Executar("DELETE FROM Etiquetas WHERE Carta_Porte IN (SELECT ID FROM Cartas_Porte WHERE " & DaCarta & ")", "Serie", Serie, "Carta_Porte", Carta_Porte)
                        ' Cartas_Porte comes last, after its events and packages. The whole
                        ' sequence runs in one transaction.
                        For Each t In {"CP_Estados", "CP_Pacotes", "Cartas_Porte"}
                            Executar($"DELETE FROM {t} WHERE " & DaCarta, "Serie", Serie, "Carta_Porte", Carta_Porte)
                        Next
                    End Sub)
    End Sub

    Public Sub Anular(Carta_Porte As Integer, Serie As String, Cliente As String, Operador As String)
        ' The client must own the waybill. With another client the condition matches no row, so no
        ' event is written and no state changes, and no error is raised here.
        NovoEstado(DaCarta & " AND Cliente = @Cliente", "Anulada", Nothing, Operador, Now, Nothing, "Serie", Serie, "Carta_Porte", Carta_Porte, "Cliente", Cliente)
    End Sub

    Public Sub AnularCPCliente(ID As Guid?, Numero As String, Cliente As String)
        ' Matches by ID or by number within the client's waybills. When ID is Nothing, ID = NULL
        ' never holds, so only the number counts. The client name is also stored as the event's
        ' operator.
        NovoEstado("Cliente = @Cliente AND (ID = @ID OR CartaPorte = @Numero)", "Anulada", Nothing, Cliente, Now, Nothing, "ID", ID, "Numero", Numero, "Cliente", Cliente)
    End Sub

    Public Sub PedidoAnulacaoCartaPorteCliente(CartaPorte As Guid, Cliente As String)
        ' The request is written only when the ID belongs to this client; otherwise the SELECT
        ' yields no row and nothing is inserted.
        Executar("INSERT INTO CP_PedidosAnulacao (CartaPorte, Cliente, Data) SELECT ID, Cliente, @Agora FROM Cartas_Porte WHERE ID = @CartaPorte AND Cliente = @Cliente",
                 "CartaPorte", CartaPorte, "Cliente", Cliente, "Agora", Now)
    End Sub

    Public Function Lista() As List(Of clsCartas_Porte)
        Return ListaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte ORDER BY Serie, Carta_Porte")
    End Function

    ''' <summary>The waybills read by the barcodes: their number, external number or a package's barcode.</summary>
    Public Function Lista(Barcodes As List(Of String)) As List(Of clsCartas_Porte)
        ' The list is bound once as @Barcodes and used in three IN tests: the waybill's number,
        ' its external number and its packages' barcodes. A waybill hit by several barcodes is
        ' still returned once.
        Return ListaDe(Of clsCartas_Porte)("SELECT c.* FROM Cartas_Porte c WHERE c.CartaPorte IN (@Barcodes) OR c.Num_Carta_Porte_Ext IN (@Barcodes) " &
                                           "OR EXISTS (SELECT 1 FROM CP_Pacotes k WHERE k.Serie = c.Serie AND k.Carta_Porte = c.Carta_Porte AND k.BarCode IN (@Barcodes)) ORDER BY c.Serie, c.Carta_Porte",
                                           "Barcodes", Barcodes)
    End Function

    Public Function Lista_UPS() As List(Of clsCarta_Porte_UPS)
        ' The carrier name is lower-cased before comparing, so "UPS" and "ups" both match.
        Return ListaDe(Of clsCarta_Porte_UPS)("SELECT * FROM Cartas_Porte WHERE LOWER(Empresa_Externa) = 'ups' ORDER BY Serie, Carta_Porte")
    End Function

    Public Function PesquisaNumeroCartaPorteExt(Numero_Carta_Porte_Ext As String, Empresa As String) As clsCartas_Porte
        ' Both sides are lower-cased, so the carrier name matches in any case; the external number
        ' must match exactly.
        Return FichaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte WHERE Num_Carta_Porte_Ext = @Numero AND LOWER(Empresa_Externa) = LOWER(@Empresa)",
                                           "Numero", Numero_Carta_Porte_Ext, "Empresa", Empresa)
    End Function

    ''' <summary>The waybill by its ID or by its number.</summary>
    Public Function PesquisaCartaPorteID(CartaPorte As String) As clsCartas_Porte
        ' The ID test lower-cases the input while the number test uses it as given, so one text
        ' can be either a GUID or a waybill number.
        Return FichaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte WHERE ID = LOWER(@CartaPorte) OR CartaPorte = @CartaPorte", "CartaPorte", CartaPorte)
    End Function

    ''' <summary>The waybill by its number, with its complaint when it has one.</summary>
    Public Function FichaNumero(CartaPorte As String) As clsCartas_Porte
        Dim umaCarta = FichaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte WHERE CartaPorte = @CartaPorte", "CartaPorte", CartaPorte)
        ' The complaint is loaded only when a waybill was found. Complaints are matched on the
        ' same text number and sorted newest first.
        If umaCarta IsNot Nothing Then
            umaCarta.Reclamacao = FichaDe(Of Reclamacao)("SELECT * FROM Reclamacoes WHERE Carta_Porte = @CartaPorte ORDER BY Data DESC", "CartaPorte", CartaPorte)
        End If
        Return umaCarta
    End Function

    Public Function Ficha(Carta_Porte As Integer, Serie As String) As clsCartas_Porte
        Return FichaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte WHERE " & DaCarta, "Serie", Serie, "Carta_Porte", Carta_Porte)
    End Function

    Public Function Ficha(ID As String) As clsCartas_Porte
        ' The ID text is lower-cased before comparing.
        Return FichaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte WHERE ID = LOWER(@ID)", "ID", ID)
    End Function

    ''' <summary>The waybill by its number or its external number.</summary>
    Public Function Ficha2(Carta_Porte As String) As clsCartas_Porte
        Return FichaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte WHERE CartaPorte = @CP OR Num_Carta_Porte_Ext = @CP", "CP", Carta_Porte)
    End Function

    ''' <summary>The waybills that match every criterion given (empty criteria are ignored); names and references match in part.</summary>
    Public Function Pesquisa(parametros As PesquisaCartasPorte) As List(Of clsCartas_Porte)
        ' Each criterion has the form "(empty OR test)", so a null or empty text, or a null date,
        ' drops it. The number matches the own or the external number. Reference and recipient
        ' match as substrings through LIKE '%' || x || '%'. Dates compare by day with both ends
        ' included. Values come from parametros' members.
        Return ListaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte WHERE (IFNULL(@Cliente, '') = '' OR Cliente = @Cliente) " &
            "AND (IFNULL(@CartaPorte, '') = '' OR CartaPorte = @CartaPorte OR Num_Carta_Porte_Ext = @CartaPorte) " &
            "AND (IFNULL(@ReferenciaCliente, '') = '' OR ReferenciaCliente LIKE '%' || @ReferenciaCliente || '%') " &
            "AND (IFNULL(@NomeDestinatario, '') = '' OR NomeDestinatario LIKE '%' || @NomeDestinatario || '%') " &
            "AND (IFNULL(@Estado, '') = '' OR Estado = @Estado) AND (@DataInicio IS NULL OR date(Data) >= date(@DataInicio)) " &
            "AND (@DataFim IS NULL OR date(Data) <= date(@DataFim)) ORDER BY Data, Serie, Carta_Porte", parametros)
    End Function

    Public Function getCartaPorteID(cliente As String, CartaPorte As String) As String
        ' Returns the ID only when the number belongs to this client.
        Return CStr(Escalar("SELECT ID FROM Cartas_Porte WHERE Cliente = @Cliente AND CartaPorte = @CartaPorte", "Cliente", cliente, "CartaPorte", CartaPorte))
    End Function

    Public Function getServicoFromAWB(CartaPorte As String) As String
        Return CStr(Escalar("SELECT c.Servico FROM Cartas_Porte c WHERE " & DoAWB, "AWB", CartaPorte))
    End Function

    Public Function getCartaPorteFromPacote(CartaPorte As String) As String
        ' Resolves a package barcode to the number of its waybill through the shared series and
        ' number.
        Return CStr(Escalar("SELECT c.CartaPorte FROM CP_Pacotes k JOIN Cartas_Porte c ON c.Serie = k.Serie AND c.Carta_Porte = k.Carta_Porte WHERE k.BarCode = @BarCode",
                            "BarCode", CartaPorte))
    End Function

    ''' <summary>The waybill's ID, or Guid.Empty when there is no such waybill.</summary>
    Public Function getCartaPorte_ID(CartaPorte As String) As Guid
        Dim ID = Escalar("SELECT c.ID FROM Cartas_Porte c WHERE " & DoAWB, "AWB", CartaPorte)
        ' No row gives Nothing, which becomes Guid.Empty. Any value found is parsed, and
        ' Guid.Parse throws FormatException if it is not GUID text.
        Return If(ID Is Nothing, Guid.Empty, Guid.Parse(CStr(ID)))
    End Function

    Public Function Ver_Filial_AWB(CartaPorte As String) As String
        Return CStr(Escalar("SELECT c.FilialDestino FROM Cartas_Porte c WHERE " & DoAWB, "AWB", CartaPorte))
    End Function

    Public Function getClienteReferenciaCartasPorte(cliente As String, Referencias As List(Of String)) As List(Of CartaPorteReferencia)
        ' Only the client's waybills whose reference is in the list, oldest first. References with
        ' no waybill are absent, and a reference used on several waybills gives several rows.
        Return ListaDe(Of CartaPorteReferencia)("SELECT ID, CartaPorte, ReferenciaCliente, Estado FROM Cartas_Porte WHERE Cliente = @Cliente AND ReferenciaCliente IN (@Referencias) ORDER BY Data",
                                                "Cliente", cliente, "Referencias", Referencias)
    End Function

    ''' <summary>Takes the next number of the last series (as getNextNumber does) and returns it as text.</summary>
    Public Function ProximoNumero() As String
        ' A fresh clsCartas_Porte serves only to carry the number out of getNextNumber; nothing
        ' else of it is kept.
        Dim umaCarta As New clsCartas_Porte
        getNextNumber(umaCarta)
        Return umaCarta.CartaPorte
    End Function

    Public Function Historico(DataInicio As DateTime, DataFim As DateTime) As DataTable
        ' Dates compare through date(), so DataFim covers that whole day whatever its time.
        Return Tabela(Historia & "date(c.Data) BETWEEN date(@DataInicio) AND date(@DataFim) ORDER BY c.Data", "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

    Public Function Historico(Cliente As String, DataInicio As DateTime, DataFim As DateTime) As DataTable
        Return Tabela(Historia & "c.Cliente = @Cliente AND date(c.Data) BETWEEN date(@DataInicio) AND date(@DataFim) ORDER BY c.Data",
                      "Cliente", Cliente, "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

    ''' <summary>Page Pagina (from 1) of Numero_Registos rows.</summary>
    Public Function Historico(Cliente As String, DataInicio As DateTime, DataFim As DateTime, Pagina As Int16, Numero_Registos As Int16) As DataTable
        ' Pages start at 1: Pagina 3 with Numero_Registos 20 gives LIMIT 20 OFFSET 40, rows 41 to
        ' 60. The arithmetic is done in Integer, not Int16.
        Return Tabela(Historia & "c.Cliente = @Cliente AND date(c.Data) BETWEEN date(@DataInicio) AND date(@DataFim) ORDER BY c.Data LIMIT @N OFFSET @Saltar",
                      "Cliente", Cliente, "DataInicio", DataInicio, "DataFim", DataFim, "N", CInt(Numero_Registos), "Saltar", (Pagina - 1) * CInt(Numero_Registos))
    End Function

    ''' <summary>The status events of one of the client's waybills.</summary>
    Public Function HistoricoCartaPorte(Cliente As String, CartaPorte As String) As DataTable
        ' Events are joined through series and number, and the client must own the waybill.
        Return Tabela("SELECT c.CartaPorte, e.Estado, e.Data, e.Observacoes FROM CP_Estados e JOIN Cartas_Porte c ON c.Serie = e.Serie AND c.Carta_Porte = e.Carta_Porte " &
                      "WHERE c.Cliente = @Cliente AND c.CartaPorte = @CartaPorte ORDER BY e.Data, e.ID", "Cliente", Cliente, "CartaPorte", CartaPorte)
    End Function

    Public Function HistoricoDestinatario(Cliente As String, DataInicio As DateTime, DataFim As DateTime, Destinatario As String) As DataTable
        ' The recipient name matches as a substring.
        Return Tabela(Historia & "c.Cliente = @Cliente AND date(c.Data) BETWEEN date(@DataInicio) AND date(@DataFim) " &
                      "AND c.NomeDestinatario LIKE '%' || @Destinatario || '%' ORDER BY c.Data",
                      "Cliente", Cliente, "DataInicio", DataInicio, "DataFim", DataFim, "Destinatario", Destinatario)
    End Function

    Public Sub Alterar_Estado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String, Operador As String, Data As DateTime)
        ' The event is dated with the Data given, not now, and carries no validation code.
        NovoEstado(DaCarta, Estado, Observacoes, Operador, Data, Nothing, "Serie", Serie, "Carta_Porte", Carta_Porte)
    End Sub

    Public Sub Alterar_Estado(Carta_Porte As Integer, Serie As String, Validacao As String, Estado As String, Observacoes As String)
        ' The event is dated now, with the validation code and no operator.
        NovoEstado(DaCarta, Estado, Observacoes, Nothing, Now, Validacao, "Serie", Serie, "Carta_Porte", Carta_Porte)
    End Sub

    Public Sub AlterarEstado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String, Operador As String)
        ' The event is dated now, with no validation code.
        NovoEstado(DaCarta, Estado, Observacoes, Operador, Now, Nothing, "Serie", Serie, "Carta_Porte", Carta_Porte)
    End Sub

    Public Sub AlterarEstado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String)
        ' Same as the overload above, with no operator.
        AlterarEstado(Carta_Porte, Serie, Estado, Observacoes, Nothing)
    End Sub

    Public Function Abertas(Cliente As String) As DataTable
        ' Open means state Aberta; Fechar_Dia moves these waybills to Fechada.
        Return Tabela(Historia & "c.Cliente = @Cliente AND c.Estado = 'Aberta' ORDER BY c.Data", "Cliente", Cliente)
    End Function

    Public Function Numero_CP_Abertas(Cliente As String) As Integer
        Return CInt(Escalar("SELECT COUNT(*) FROM Cartas_Porte WHERE Cliente = @Cliente AND Estado = 'Aberta'", "Cliente", Cliente))
    End Function

    ''' <summary>Closes (state "Fechada") every open waybill of the client.</summary>
    Public Sub Fechar_Dia(Cliente As String, Operador As String)
        ' NovoEstado evaluates Estado = 'Aberta' before it changes the state, so each open waybill
        ' gets exactly one Fechada event. When none is open, nothing is written.
        NovoEstado("Cliente = @Cliente AND Estado = 'Aberta'", "Fechada", Nothing, Operador, Now, Nothing, "Cliente", Cliente)
    End Sub

    Public Function Fecho_Dia(Cliente As String, Dia As DateTime) As DataTable
        ' Every waybill of the client on that day except cancelled ones, whatever its state.
        Return Tabela(Historia & "c.Cliente = @Cliente AND date(c.Data) = date(@Dia) AND c.Estado <> 'Anulada' ORDER BY c.Data", "Cliente", Cliente, "Dia", Dia)
    End Function

    Public Sub AlterarServico(Carta_Porte As Integer, Serie As String, Servico As String, Utilizador As String)
        EmTransacao(Sub()
                        Executar("UPDATE Cartas_Porte SET Servico = @Servico WHERE " & DaCarta, "Serie", Serie, "Carta_Porte", Carta_Porte, "Servico", Servico)
                        ' RegistarLog selects the waybill by the same condition, so the log row
                        ' exists only when the waybill does. Update and log share one transaction.
                        RegistarLog(DaCarta, Utilizador, "Serviço alterado para " & Servico, "Serie", Serie, "Carta_Porte", Carta_Porte)
                    End Sub)
    End Sub

    Public Sub AlterarCartaPorteCliente(ID As Guid, Cliente As String, Operador As String)
        EmTransacao(Sub()
                        Executar("UPDATE Cartas_Porte SET Cliente = @Cliente WHERE ID = @ID", "ID", ID, "Cliente", Cliente)
                        ' The log finds the waybill by ID after the client has changed, so the row
                        ' carries the new state of the waybill.
                        RegistarLog("ID = @ID", Operador, "Cliente alterado para " & Cliente, "ID", ID)
                    End Sub)
    End Sub

    Public Function getCartaPorteLogs(Serie As String, Carta_Porte As Integer) As List(Of CartaPorteLog)
        ' CartaPorteLog rows hold series and number as well as the ID, so both overloads reach the
        ' same history.
        Return ListaDe(Of CartaPorteLog)("SELECT * FROM CartaPorteLog WHERE " & DaCarta & " ORDER BY Data, ID", "Serie", Serie, "Carta_Porte", Carta_Porte)
    End Function

    Public Function getCartaPorteLogs(ID As Guid) As List(Of CartaPorteLog)
        Return ListaDe(Of CartaPorteLog)("SELECT * FROM CartaPorteLog WHERE CartaPorte = @ID ORDER BY Data, ID", "ID", ID)
    End Function

#End Region

#Region "External numbers, UPS import, warnings"

    ''' <summary>
    ''' Columns for the external-carrier views; the text ends in WHERE.
    ''' </summary>
    Private Const NumeroExterno As String = "SELECT CartaPorte, Cliente, Empresa_Externa, Num_Carta_Porte_Ext, Servico_Ext FROM Cartas_Porte WHERE "

    Public Function Lista_Cartas_Porte_N_Ext(Empresa As String, Cartas_Porte As List(Of String)) As List(Of clsCarta_Porte_Cliente)
        ' The carrier name compares in any case; numbers not found are left out.
        Return ListaDe(Of clsCarta_Porte_Cliente)(NumeroExterno & "LOWER(Empresa_Externa) = LOWER(@Empresa) AND CartaPorte IN (@CPs) ORDER BY CartaPorte",
                                                  "Empresa", Empresa, "CPs", Cartas_Porte)
    End Function

    Public Function Lista_Cartas_Porte_N_Ext_UPS(Cartas_Porte As List(Of String)) As List(Of clsCarta_Porte_Cliente)
        ' Delegates with the carrier fixed to "ups".
        Return Lista_Cartas_Porte_N_Ext("ups", Cartas_Porte)
    End Function

    Public Function Lista_Cartas_Porte_N_Ext_Tipsa(Empresa As String, Cartas_Porte As List(Of String)) As List(Of clsCarta_Porte_Cliente)
        ' Same query; the carrier name is passed straight through.
        Return Lista_Cartas_Porte_N_Ext(Empresa, Cartas_Porte)
    End Function

    Public Function Ver_Carta_Porte_N_Ext(Empresa As String, Cartas_Porte As String) As clsCarta_Porte_Cliente
        Return FichaDe(Of clsCarta_Porte_Cliente)(NumeroExterno & "LOWER(Empresa_Externa) = LOWER(@Empresa) AND CartaPorte = @CP", "Empresa", Empresa, "CP", Cartas_Porte)
    End Function

    Public Sub AlterarCartaPorteEmpresa(alteracao As CartaPorteEmpresa, Operador As String)
        EmTransacao(Sub()
                        ' The values come from alteracao, whose CartaPorte holds the waybill's ID.
                        ' The log uses the same condition and object.
                        Executar("UPDATE Cartas_Porte SET Empresa_Externa = @Empresa_Externa, Num_Carta_Porte_Ext = @Num_Carta_Porte_Ext, " &
                                 "Servico_Ext = @Servico_Ext WHERE ID = @CartaPorte", alteracao)
                        RegistarLog("ID = @CartaPorte", Operador, "Empresa externa alterada para " & alteracao.Empresa_Externa, alteracao)
                    End Sub)
    End Sub

    Public Function ExistTrackingNumbers(TrackingNumbers As List(Of String)) As List(Of String)
        ' Returns only those given numbers already stored as external numbers; an empty result
        ' means none exists yet.
        Return Textos("SELECT Num_Carta_Porte_Ext FROM Cartas_Porte WHERE Num_Carta_Porte_Ext IN (@TrackingNumbers)", "TrackingNumbers", TrackingNumbers)
    End Function

    Public Sub InserirCartasPorteUPS(CartasPorte As List(Of clsCartas_Porte))
        EmTransacao(Sub()
                        ' Every waybill goes through Inserir inside one transaction.
                        For i = 0 To CartasPorte.Count - 1
                            Inserir(CartasPorte(i))
                        Next
                    End Sub)
    End Sub

    ''' <summary>The warnings for extras whose service and package type (empty = any) match and whose country and postcode range hold the origin or the destination.</summary>
    Public Function getCartasPorteAvisosExtras(Cliente As String, Servico As String, CodigoPostalOrigem As String, LocalidadeOrigem As String, PaisOrigem As String, CodigoPostalDestino As String, LocalidadeDestino As String, PaisDestino As String, TipoPacote As String) As List(Of String)
        ' A rule with an empty service or package type applies to any. A rule with no
        ' CodigoPostalInicial covers the whole country; otherwise the postcode must lie between
        ' the initial and final codes, both included. A rule matches when either origin or
        ' destination fits, and a rule that fits both is still returned once.
        Return Textos("SELECT Aviso FROM AvisosExtras WHERE (IFNULL(Servico, '') = '' OR Servico = @Servico) AND (IFNULL(TipoPacote, '') = '' OR TipoPacote = @TipoPacote) " &
                      "AND ((Pais = @PaisOrigem AND (CodigoPostalInicial IS NULL OR @CPOrigem BETWEEN CodigoPostalInicial AND CodigoPostalFinal)) " &
                      "OR (Pais = @PaisDestino AND (CodigoPostalInicial IS NULL OR @CPDestino BETWEEN CodigoPostalInicial AND CodigoPostalFinal)))",
                      "Servico", Servico, "TipoPacote", TipoPacote, "PaisOrigem", PaisOrigem, "CPOrigem", CodigoPostalOrigem, "PaisDestino", PaisDestino, "CPDestino", CodigoPostalDestino)
    End Function

    Public Function getCartasPorteAvisosRedur(CodigoPostalDestino As String, PaisDestino As String) As List(Of String)
        ' Same range rule as the extras warnings, tested on the destination only.
        Return Textos("SELECT Aviso FROM AvisosRedur WHERE Pais = @Pais AND (CodigoPostalInicial IS NULL OR @CP BETWEEN CodigoPostalInicial AND CodigoPostalFinal)",
                      "Pais", PaisDestino, "CP", CodigoPostalDestino)
    End Function

#End Region

#Region "Labels and guides"

    ''' <summary>
    ''' One row per package. The inner join on CP_Pacotes drops waybills with no packages. The left
    ''' join on Etiquetas keeps packages whose label is not stored yet, with null label columns. The
    ''' text ends in WHERE.
    ''' </summary>
    Private Const Etiqueta As String = "SELECT c.ID, c.CartaPorte, c.Data, c.Cliente, c.NomeRemetente, c.CidadeRemetente, c.PaisRemetente, c.NomeDestinatario, " &
        "c.Morada1Destinatario, c.CodigoPostalDestinatario, c.CidadeDestinatario, c.PaisDestinatario, c.Servico, c.Total_Pacotes, k.Id_Pacote AS Pacote, " &
        "k.Peso, k.BarCode, e.Etiqueta, e.Carta_Porte_Ext, e.Tipo FROM Cartas_Porte c JOIN CP_Pacotes k ON k.Serie = c.Serie AND k.Carta_Porte = c.Carta_Porte " &
        "LEFT JOIN Etiquetas e ON e.Carta_Porte = c.ID AND e.Pacote = k.Id_Pacote WHERE "
    ''' <summary>
    ''' One row per waybill with its totals, for the label summary; the text ends in WHERE.
    ''' </summary>
    Private Const Resumo As String = "SELECT c.ID, c.CartaPorte, c.Data, c.Cliente, c.NomeRemetente, c.NomeDestinatario, c.Morada1Destinatario, " &
        "c.CodigoPostalDestinatario, c.CidadeDestinatario, c.PaisDestinatario, c.Servico, c.Total_Pacotes, c.Total_Kgs FROM Cartas_Porte c WHERE "

    Public Function Carta_Porte_Etiqueta(Carta_Porte As Integer, Serie As String) As DataTable
        Return Tabela(Etiqueta & "c.Serie = @Serie AND c.Carta_Porte = @Carta_Porte ORDER BY k.Id_Pacote", "Serie", Serie, "Carta_Porte", Carta_Porte)
    End Function

    Public Function Carta_Porte_Etiqueta(Cliente As String, Carta_Porte As Integer, Serie As String) As DataTable
        ' The added client test limits a client to its own labels.
        Return Tabela(Etiqueta & "c.Cliente = @Cliente AND c.Serie = @Serie AND c.Carta_Porte = @Carta_Porte ORDER BY k.Id_Pacote",
                      "Cliente", Cliente, "Serie", Serie, "Carta_Porte", Carta_Porte)
    End Function

    Public Function Carta_Porte_Etiqueta_ID(ID As String) As DataTable
        ' The ID is lower-cased before comparing; rows come in package order.
        Return Tabela(Etiqueta & "c.ID = LOWER(@ID) ORDER BY k.Id_Pacote", "ID", ID)
    End Function

    Public Function Carta_Porte_Etiqueta_ID(Cliente As String, ID As String) As DataTable
        Return Tabela(Etiqueta & "c.Cliente = @Cliente AND c.ID = LOWER(@ID) ORDER BY k.Id_Pacote", "Cliente", Cliente, "ID", ID)
    End Function

    Public Function Carta_Porte_Etiqueta_Resumo(ID As String) As DataTable
        Return Tabela(Resumo & "c.ID = LOWER(@ID)", "ID", ID)
    End Function

    Public Function Carta_Porte_Etiqueta_Resumo(Carta_Porte As Integer, Serie As String) As DataTable
        Return Tabela(Resumo & "c.Serie = @Serie AND c.Carta_Porte = @Carta_Porte", "Serie", Serie, "Carta_Porte", Carta_Porte)
    End Function

    Public Function Ver_Cartas_Porte_Guia(CPs As List(Of String)) As DataTable
        ' Guia ends at FROM, so the table and its alias are supplied here.
        Return Tabela(Guia & "Cartas_Porte c WHERE c.CartaPorte IN (@CPs) ORDER BY c.CartaPorte", "CPs", CPs)
    End Function

    Public Function Ver_CP_Espera_Levantamento(Empresa As String, Servico As String) As List(Of clsCliente_Cartas_Porte)
        ' Seguimento with the state fixed to Espera Levantamento, filtered by company and by
        ' service, where empty means any.
        Return ListaDe(Of clsCliente_Cartas_Porte)(Seguimento & "c.Estado = @Estado AND " & DaEmpresa & " AND (IFNULL(@Servico, '') = '' OR c.Servico = @Servico) ORDER BY c.Data",
                                                   "Estado", EsperaLevantamento, "Empresa", Empresa, "Servico", Servico)
    End Function

    Public Function Numero_CP_Espera_Guias() As Integer
        ' Counts every waybill in that state, of any company or service.
        Return CInt(Escalar("SELECT COUNT(*) FROM Cartas_Porte WHERE Estado = @Estado", "Estado", EsperaLevantamento))
    End Function

#End Region

#Region "Deliveries and COD guides"

    ''' <summary>
    ''' Joins deliveries to waybills by text number and limits them to one courier. It starts
    ''' without FROM so it can follow a column list or Guia. It ends with AND, so callers add a
    ''' condition.
    ''' </summary>
    Private Const Entregas As String = "CP_Entregas en JOIN Cartas_Porte c ON c.CartaPorte = en.CartaPorte WHERE en.Estafeta = @Estafeta AND "
    Private Const EntregasCOD As String = "SELECT en.Estafeta, en.Data, c.CartaPorte, c.Cliente, c.NomeRemetente, c.NomeDestinatario, c.Valor AS MontanteCOD " &
        "FROM CP_Entregas en JOIN Cartas_Porte c ON c.CartaPorte = en.CartaPorte WHERE c.Contra_Reembolso = 1 AND date(en.Data) = date(@Data) "

    Public Function ListaEntregasEstafeta(Estafeta As String, Data As Date) As List(Of clsEntregasEstafeta)
        ' The column list ends with FROM so that Entregas can follow it.
        Return ListaDe(Of clsEntregasEstafeta)("SELECT en.*, c.NomeDestinatario, c.Morada1Destinatario, c.CodigoPostalDestinatario, c.CidadeDestinatario FROM " &
                                              Entregas & "date(en.Data) = date(@Data) ORDER BY en.Data, en.CartaPorte", "Estafeta", Estafeta, "Data", Data)
    End Function

    ''' <summary>The courier's deliveries not yet done.</summary>
    Public Function getEstafetaEntregas(Estafeta As String) As DataTable
        ' en.Entregue = 0 keeps the rounds not yet delivered, of any day.
        Return Tabela(Guia & Entregas & "en.Entregue = 0 ORDER BY en.Data, c.CartaPorte", "Estafeta", Estafeta)
    End Function

    Public Function getEstafetaEntregasTodasDia(Estafeta As String, Data As DateTime) As DataTable
        Return Tabela(Guia & Entregas & "date(en.Data) = date(@Data) ORDER BY en.Data, c.CartaPorte", "Estafeta", Estafeta, "Data", Data)
    End Function

    ''' <summary>Records each delivery on the courier's round for its day (replacing that day's result); a delivered waybill gets the state "Entregue".</summary>
    Public Sub RegistarEntregas(Entregas As List(Of RegistoEntrega))
        EmTransacao(Sub()
                        For Each umaEntrega In Entregas
                            ' Deleting the same waybill, courier and day first lets a round be
                            ' sent again: the new result replaces the old one instead of adding a
                            ' row.
                            Executar("DELETE FROM CP_Entregas WHERE CartaPorte = @CartaPorte AND Estafeta = @Estafeta AND date(Data) = date(@Data)", umaEntrega)
                            Executar("INSERT INTO CP_Entregas (CartaPorte, Estafeta, Data, Entregue, Observacoes) VALUES (@CartaPorte, @Estafeta, @Data, @Entregue, @Observacoes)", umaEntrega)
                            ' Only a delivered entry changes the state. The event is dated with
                            ' the delivery's Data, has the courier as operator, and finds the
                            ' waybill by its text number.
                            If umaEntrega.Entregue Then NovoEstado("CartaPorte = @CartaPorte", "Entregue", umaEntrega.Observacoes, umaEntrega.Estafeta, umaEntrega.Data, Nothing, umaEntrega)
                        Next
                    End Sub)
    End Sub

    Public Function ListaEntregasCOD(Estafeta As String, Data As Date) As List(Of clsEstafetasEntregasCOD)
        ' One courier's COD deliveries of the day, by number.
        Return ListaDe(Of clsEstafetasEntregasCOD)(EntregasCOD & "AND en.Estafeta = @Estafeta ORDER BY c.CartaPorte", "Estafeta", Estafeta, "Data", Data)
    End Function

    Public Function ListaEntregasCODTodos(Data As Date) As List(Of clsEstafetasEntregasCOD)
        ' Every courier's COD deliveries of the day, sorted by courier.
        Return ListaDe(Of clsEstafetasEntregasCOD)(EntregasCOD & "ORDER BY en.Estafeta, c.CartaPorte", "Data", Data)
    End Function

#End Region

#Region "Billing and export"

    ''' <summary>
    ''' Shapes pickups (Recolhas) like waybills by renaming their columns, so they map to
    ''' clsCartas_Porte. A pickup counts as unbilled while CP_Faturacao has no row with its ID, the
    ''' same table used for waybills. The text ends with AND.
    ''' </summary>
    Private Const Recolha As String = "SELECT r.ID, r.Numero AS CartaPorte, r.Cliente, r.DataRecolhaPedida AS Data, r.ServicoMarcado AS Servico, " &
        "r.NCaixasMarcadas AS Total_Pacotes FROM Recolhas r WHERE NOT EXISTS (SELECT 1 FROM CP_Faturacao f WHERE f.ID = r.ID) AND "

    Public Function Lista_Faturacao(Carta_Porte As List(Of String)) As List(Of clsCartas_Porte)
        ' Only the unbilled waybills among the numbers given.
        Return ListaDe(Of clsCartas_Porte)("SELECT c.* FROM Cartas_Porte c WHERE c.CartaPorte IN (@CPs) AND " & NaoFaturada & " ORDER BY c.Data, c.CartaPorte", "CPs", Carta_Porte)
    End Function

    Public Function Lista_Faturacao(DataInicio As DateTime, DataFim As DateTime) As List(Of clsCartas_Porte)
        ' Unbilled waybills of the period, compared by day with both ends included.
        Return ListaDe(Of clsCartas_Porte)("SELECT c.* FROM Cartas_Porte c WHERE date(c.Data) BETWEEN date(@DataInicio) AND date(@DataFim) AND " & NaoFaturada &
                                           " ORDER BY c.Data, c.CartaPorte", "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

    Public Function Lista_Faturacao_Recolhas(Carta_Porte As List(Of String)) As List(Of clsCartas_Porte)
        Return ListaDe(Of clsCartas_Porte)(Recolha & "r.Numero IN (@Numeros) ORDER BY r.DataRecolhaPedida, r.Numero", "Numeros", Carta_Porte)
    End Function

    Public Function Lista_Faturacao_Recolhas(DataInicio As DateTime, DataFim As DateTime) As List(Of clsCartas_Porte)
        Return ListaDe(Of clsCartas_Porte)(Recolha & "date(r.DataRecolhaPedida) BETWEEN date(@DataInicio) AND date(@DataFim) ORDER BY r.DataRecolhaPedida, r.Numero",
                                           "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

    ''' <summary>The numbers of the waybills of the day not yet billed.</summary>
    Public Function Cartas_Porte_Faturar(Dia As DateTime) As List(Of String)
        Return Textos("SELECT c.CartaPorte FROM Cartas_Porte c WHERE date(c.Data) = date(@Dia) AND " & NaoFaturada & " ORDER BY c.CartaPorte", "Dia", Dia)
    End Function

    ''' <summary>The cancelled waybills among the numbers given.</summary>
    Public Function verCartasPorteAnulasFaturacao(CartasPorte As List(Of String)) As List(Of String)
        Return Textos("SELECT CartaPorte FROM Cartas_Porte WHERE CartaPorte IN (@CPs) AND Estado = 'Anulada' ORDER BY CartaPorte", "CPs", CartasPorte)
    End Function

    ''' <summary>Marks the waybills (or pickups, by ID) billed.</summary>
    Public Sub RegistarFaturacao(Cartas_Porte As List(Of clsCartas_Porte))
        ' The waybills' IDs go to Marcar, which writes one CP_Faturacao row per ID.
        Marcar("CP_Faturacao", Cartas_Porte.Select(Function(c) c.ID))
    End Sub

    Private Shared Sub Marcar(TabelaMarca As String, IDs As IEnumerable(Of String))
        EmTransacao(Sub()
                        For Each ID In IDs
                            ' INSERT OR IGNORE skips a row that would break a unique constraint,
                            ' so marking twice does not fail. IDs are stored lower-cased and all
                            ' rows share one transaction. TabelaMarca goes into the SQL text, and
                            ' the callers here pass CP_Faturacao or CP_Exportacoes.
                            Executar($"INSERT OR IGNORE INTO {TabelaMarca} (ID, Data) VALUES (LOWER(@ID), @Agora)", "ID", ID, "Agora", Now)
                        Next
                    End Sub)
    End Sub

    Public Function ver_Cartas_Porte_Erro_Faturacao() As List(Of clsCarta_Porte_Erro_Faturacao)
        ' Billing errors flagged in follow-up and not yet checked.
        ' Registar_Cartas_Porte_Erro_Faturacao_Verificado sets the check flag, which takes them
        ' out of this list.
        Return ListaDe(Of clsCarta_Porte_Erro_Faturacao)("SELECT g.CartaPorte, c.CartaPorte AS Numero, c.Cliente, g.Observacoes, g.Operador, g.Data " &
            "FROM CP_Seguimento g JOIN Cartas_Porte c ON c.ID = g.CartaPorte WHERE g.ErroFaturacao = 1 AND g.ErroFaturacaoVerificado = 0 ORDER BY g.Data")
    End Function

    Public Sub Registar_Cartas_Porte_Erro_Faturacao_Verificado(umaCarta_Porte As clsCarta_Porte_Erro_Faturacao)
        ' The follow-up row is matched by the waybill ID in umaCarta_Porte.CartaPorte.
        Executar("UPDATE CP_Seguimento SET ErroFaturacaoVerificado = 1 WHERE CartaPorte = @CartaPorte", umaCarta_Porte)
    End Sub

    ''' <summary>The company's waybills of the services given not yet exported, per client.</summary>
    Public Function Ver_Cartas_Porte_Exportar(Empresa As String, Servicos As List(Of String)) As System.ComponentModel.BindingList(Of ClienteCartasPorte)
        ' Only waybills of the company whose service is in the list and that have no
        ' CP_Exportacoes row. Sorting by client first keeps each client's rows together.
        Dim linhas = Tabela("SELECT c.*, u.Nome AS NomeCliente" & ComCliente & "WHERE s.Empresa = @Empresa AND c.Servico IN (@Servicos) " &
                            "AND NOT EXISTS (SELECT 1 FROM CP_Exportacoes x WHERE x.ID = c.ID) ORDER BY c.Cliente, c.Data, c.CartaPorte",
                            "Empresa", Empresa, "Servicos", Servicos).AsEnumerable()
        ' Rows are grouped by client text, and LINQ's GroupBy keeps the order in which clients
        ' first appear, so the result follows the SQL order. The client name comes from each
        ' group's first row, with DBNull giving Nothing. Each row is mapped to a clsCartas_Porte.
        ' No rows give an empty list.
        Return New System.ComponentModel.BindingList(Of ClienteCartasPorte)(
            linhas.GroupBy(Function(r) r("Cliente").ToString()).Select(Function(g) New ClienteCartasPorte With {
                .Cliente = g.Key, .Nome = If(TypeOf g.First()("NomeCliente") Is DBNull, Nothing, CStr(g.First()("NomeCliente"))),
                .CartasPorte = g.Select(Function(r) Mapear(Of clsCartas_Porte)(r)).ToList()}).ToList())
    End Function

    ''' <summary>Marks the waybills (or pickups, by ID) exported.</summary>
    Public Sub RegistarExportacao(IDs As List(Of String))
        ' Writes one CP_Exportacoes row per ID.
        Marcar("CP_Exportacoes", IDs)
    End Sub

    Public Sub AnularExportacao(Serie As String, Carta_Porte As Integer, Operador As String)
        EmTransacao(Sub()
                        ' Removing the export mark puts the waybill back in
                        ' Ver_Cartas_Porte_Exportar's results; the log records the undo.
                        Executar("DELETE FROM CP_Exportacoes WHERE ID IN (SELECT ID FROM Cartas_Porte WHERE " & DaCarta & ")", "Serie", Serie, "Carta_Porte", Carta_Porte)
                        RegistarLog(DaCarta, Operador, "Exportação anulada", "Serie", Serie, "Carta_Porte", Carta_Porte)
                    End Sub)
    End Sub

#End Region

#Region "Manual price, extras, billing alerts"

    Public Sub RegistarPrecoManual(CartaPorte As Guid, Valor As Decimal, ValorFornecedor As Decimal, ValorTaxaCombustivel As Decimal, Operador As String)
        EmTransacao(Sub()
                        ' INSERT OR REPLACE overwrites a row that conflicts on a unique key, so a
                        ' new manual price takes the place of the earlier one instead of failing.
                        Executar("INSERT OR REPLACE INTO CP_PrecoManual (CartaPorte, Valor, ValorFornecedor, ValorTaxaCombustivel, Operador, Data) " &
                                 "VALUES (@CartaPorte, @Valor, @ValorFornecedor, @ValorTaxaCombustivel, @Operador, @Agora)",
                                 "CartaPorte", CartaPorte, "Valor", Valor, "ValorFornecedor", ValorFornecedor, "ValorTaxaCombustivel", ValorTaxaCombustivel,
                                 "Operador", Operador, "Agora", Now)
                        ' The log text prints Valor in the current culture's number format.
                        RegistarLog("ID = @ID", Operador, $"Preço manual {Valor}", "ID", CartaPorte)
                    End Sub)
    End Sub

    ''' <summary>Records the e-mail about a manual price change and returns its ID.</summary>
    Public Function RegistarEmailAlteracaoPrecoManual(CartaPorte As String, PrecoManual As Decimal, PrecoManualFornecedor As Decimal, PrecoManualTaxaCombustivel As Decimal, NomeOperador As String, Data As DateTime) As Guid
        ' The ID is generated here so the caller gets it back without reading the database.
        Dim ID = Guid.NewGuid()
        Executar("INSERT INTO CP_EmailsPrecoManual (ID, CartaPorte, PrecoManual, PrecoManualFornecedor, PrecoManualTaxaCombustivel, NomeOperador, Data) " &
                 "VALUES (@ID, @CartaPorte, @PrecoManual, @PrecoManualFornecedor, @PrecoManualTaxaCombustivel, @NomeOperador, @Data)",
                 "ID", ID, "CartaPorte", CartaPorte, "PrecoManual", PrecoManual, "PrecoManualFornecedor", PrecoManualFornecedor,
                 "PrecoManualTaxaCombustivel", PrecoManualTaxaCombustivel, "NomeOperador", NomeOperador, "Data", Data)
        Return ID
    End Function

    Public Sub InserirCartaorteCustoExtra(umExtra As CartaPorteExtra, Operador As String)
        EmTransacao(Sub()
                        ' CartaPorte.Value throws InvalidOperationException when the extra has no
                        ' waybill ID. The supplier value is 0 and no fuel-tax code is set.
                        RegistarExtras(umExtra.CartaPorte.Value, umExtra.Extra, umExtra.Descricao, umExtra.Valor, 0, Nothing)
                        RegistarLog("ID = @CartaPorte", Operador, $"Custo extra {umExtra.Extra} adicionado: {umExtra.Valor}", umExtra)
                    End Sub)
    End Sub

    Public Sub EliminarCartaPorteCustoExtra(umExtra As CartaPorteExtra, Operador As String)
        EmTransacao(Sub()
                        ' Removes every extra of the waybill with this code and description.
                        Executar("DELETE FROM CP_Extras WHERE CartaPorte = @CartaPorte AND Extra = @Extra AND Descricao = @Descricao", umExtra)
                        RegistarLog("ID = @CartaPorte", Operador, $"Custo extra {umExtra.Extra} eliminado", umExtra)
                    End Sub)
    End Sub

    Public Function getExtras() As List(Of Extras)
        Return ListaDe(Of Extras)("SELECT * FROM Extras ORDER BY Extra")
    End Function

    Public Sub RegistarExtras(CartaPorte As Guid, Extra As String, Descricao As String, Valor As Decimal, ValorFornecedor As Decimal, TaxaCombustivel As String)
        Executar("INSERT INTO CP_Extras (CartaPorte, Extra, Descricao, Valor, ValorFornecedor, TaxaCombustivel, Data) " &
                 "VALUES (@CartaPorte, @Extra, @Descricao, @Valor, @ValorFornecedor, @TaxaCombustivel, @Agora)",
                 "CartaPorte", CartaPorte, "Extra", Extra, "Descricao", Descricao, "Valor", Valor, "ValorFornecedor", ValorFornecedor,
                 "TaxaCombustivel", TaxaCombustivel, "Agora", Now)
    End Sub

    Private Const Pedido As String = "SELECT a.ID, a.CartaPorte, c.CartaPorte AS Numero, a.Alerta, a.Observacoes, a.OperadorAlerta, a.Data, a.Operador, " &
        "a.OperadorAprovacao FROM CP_AlertasFaturacao a JOIN Cartas_Porte c ON c.ID = a.CartaPorte WHERE "

    Public Function getAlertasFaturacao() As List(Of AlertaFaturacao)
        Return ListaDe(Of AlertaFaturacao)("SELECT * FROM AlertasFaturacao ORDER BY Alerta")
    End Function

    Public Sub gravarAlerta(umAlerta As CartaPorteAlertaFaturacao)
        ' Each alert gets a new ID. The alert's operator goes to OperadorAlerta, while Operador
        ' and OperadorAprovacao are not set here, which keeps the alert in getAlertaPorTratar.
        Executar("INSERT INTO CP_AlertasFaturacao (ID, CartaPorte, Alerta, Observacoes, OperadorAlerta, Data) " &
                 "VALUES (@ID, @CartaPorte, @Alerta, @Observacoes, @Operador, @Agora)", "ID", Guid.NewGuid(), "Agora", Now, umAlerta)
    End Sub

    ''' <summary>Deletes the waybill's alerts of the alert's type.</summary>
    Public Sub EliminarCartaPorteAlerta(umAlerta As CartaPorteAlertaFaturacao, Operador As String)
        EmTransacao(Sub()
                        ' Deletes every alert of this type on the waybill, handled or not.
                        Executar("DELETE FROM CP_AlertasFaturacao WHERE CartaPorte = @CartaPorte AND Alerta = @Alerta", umAlerta)
                        RegistarLog("ID = @CartaPorte", Operador, $"Alerta de faturação {umAlerta.Alerta} eliminado", umAlerta)
                    End Sub)
    End Sub

    ''' <summary>The alerts handled and not yet approved by the administration.</summary>
    Public Function getAlertaPorAprovarAdministracao() As List(Of PedidoAprovacaoAlerta)
        ' Second stage: handled (Operador set) but not yet approved.
        Return ListaDe(Of PedidoAprovacaoAlerta)(Pedido & "a.Operador IS NOT NULL AND a.OperadorAprovacao IS NULL ORDER BY a.Data")
    End Function

    ''' <summary>The alerts of the type not yet handled.</summary>
    Public Function getAlertaPorTratar(Alerta As Byte) As List(Of PedidoAprovacaoAlerta)
        ' First stage: alerts of this type with no handler yet.
        Return ListaDe(Of PedidoAprovacaoAlerta)(Pedido & "a.Alerta = @Alerta AND a.Operador IS NULL ORDER BY a.Data", "Alerta", Alerta)
    End Function

    Public Sub RegistarAlertaTratado(umPedido As PedidoAprovacaoAlerta)
        ' Setting the handler moves the alert from the to-handle list to the to-approve list.
        Executar("UPDATE CP_AlertasFaturacao SET Operador = @Operador, DataTratamento = @Agora WHERE ID = @ID", "Agora", Now, umPedido)
    End Sub

    Public Sub RegistarAlertaAprovarAdministracao(umPedido As PedidoAprovacaoAlerta)
        ' Approval takes the alert out of both lists.
        Executar("UPDATE CP_AlertasFaturacao SET OperadorAprovacao = @OperadorAprovacao, DataAprovacao = @Agora WHERE ID = @ID", "Agora", Now, umPedido)
    End Sub

#End Region

#Region "Scans, measures, verification"

    Public Sub RegistarPicagem(BarCode As String, Operador As String)
        ' The scan is stored as read, with no check that the barcode belongs to any waybill; Lido
        ' makes that link at read time.
        Executar("INSERT INTO CP_Picagens (BarCode, Operador, Data) VALUES (@BarCode, @Operador, @Agora)", "BarCode", BarCode, "Operador", Operador, "Agora", Now)
    End Sub

    ''' <summary>The day's scans, per waybill read: its first and last scan and each scan.</summary>
    Public Function getCartasPorteRecolhidas(Dia As Date) As RegistoPicagens
        ' Each of the day's scans joins the waybill it read through Lido. Sorting by number and
        ' then scan time keeps a waybill's scans together and in time order.
        Dim linhas = Tabela("SELECT c.CartaPorte, c.Cliente, c.Estado, c.Data, p.BarCode, p.Operador, p.Data AS DataPicagem FROM CP_Picagens p " &
                            "JOIN Cartas_Porte c ON " & Lido("p") & " WHERE date(p.Data) = date(@Dia) ORDER BY c.CartaPorte, p.Data, p.ID", "Dia", Dia).AsEnumerable()
        ' Dia.Date drops the time of day.
        Return New RegistoPicagens With {.Dia = Dia.Date, .CartasPorte = linhas.GroupBy(Function(r) CStr(r("CartaPorte"))).Select(
            Function(g)
                ' The waybill's fields come from the first row of its group.
                Dim umaCarta = Mapear(Of CartaPorteRecolhida)(g.First())
                ' One volume per scan, so a package scanned twice appears twice. Operador goes
                ' through ToString, so a null operator becomes an empty text.
                umaCarta.Volumes = g.Select(Function(r) New CartaPorteRecolhidaPacote With {.BarCode = CStr(r("BarCode")), .Operador = r("Operador").ToString(), .Data = CDate(r("DataPicagem"))}).ToList()
                ' Each group has at least one row, so Min and Max of the scan times always have a
                ' value.
                umaCarta.DataInicial = umaCarta.Volumes.Min(Function(v) v.Data)
                umaCarta.DataFinal = umaCarta.Volumes.Max(Function(v) v.Data)
                Return umaCarta
            End Function).ToList()}
    End Function

    Public Sub AuditarVolume(auditoria As AuditoriaVolume)
        ' The measure is stored by barcode; Lido matches it to a waybill later.
        Executar("INSERT INTO CP_AuditoriaVolumes (BarCode, Peso, Altura, Largura, Comprimento, Operador, Data) " &
                 "VALUES (@BarCode, @Peso, @Altura, @Largura, @Comprimento, @Operador, @Agora)", "Agora", Now, auditoria)
    End Sub

    Public Sub AuditarVolumes(auditoria As List(Of AuditoriaVolume))
        ' All measures run in one transaction, each through AuditarVolume.
        EmTransacao(Sub() auditoria.ForEach(AddressOf AuditarVolume))
    End Sub

    ''' <summary>Today's arrivals at the warehouse (packages measured) of the branch's clients, per waybill.</summary>
    Public Function Ver_CP_Entrada_Armazem(Filial As String) As List(Of clsEntradasArmazem)
        ' Counts measures, not distinct packages: a package measured twice adds 2 to Volumes and
        ' its weight twice to Peso. The test on u.Filial leaves out waybills whose client has no
        ' Utilizadores row. Hoje is bound to Today.
        Return ListaDe(Of clsEntradasArmazem)("SELECT c.CartaPorte, c.Cliente, u.Nome, COUNT(a.ID) AS Volumes, SUM(a.Peso) AS Peso, c.Total_Kgs, MAX(a.Data) AS Data " &
            "FROM CP_AuditoriaVolumes a JOIN Cartas_Porte c ON " & Lido("a") & " LEFT JOIN Utilizadores u ON u.Username = c.Cliente " &
            "WHERE date(a.Data) = date(@Hoje) AND u.Filial = @Filial GROUP BY c.CartaPorte, c.Cliente, u.Nome, c.Total_Kgs ORDER BY c.CartaPorte",
            "Hoje", Today, "Filial", Filial)
    End Function

    Private Shared ReadOnly PorVerificar As String = "c.Estado <> 'Anulada' AND NOT EXISTS (SELECT 1 FROM CP_Picagens p WHERE " & Lido("p") & ") AND " & DaEmpresa

    ''' <summary>The company's waybills of the period not cancelled and never scanned.</summary>
    Public Function Lista_Em_Falta_Verificar(Data_Inicio As DateTime, Data_Fim As DateTime, Empresa As String) As List(Of clsCartas_Porte)
        ' A scan on any day counts, so a waybill scanned even once is never listed.
        Return ListaDe(Of clsCartas_Porte)("SELECT c.*" & ComCliente & "WHERE date(c.Data) BETWEEN date(@Data_Inicio) AND date(@Data_Fim) AND " & PorVerificar &
                                           " ORDER BY c.Data, c.CartaPorte", "Data_Inicio", Data_Inicio, "Data_Fim", Data_Fim, "Empresa", Empresa)
    End Function

    ''' <summary>Per client of the branch, how many of the day's waybills of the company are not cancelled and never scanned.</summary>
    Public Function Lista_Em_Falta_Verificar_2(Empresa As String, Filial As String, Dia As DateTime) As List(Of ClientesPorVerificar)
        ' Counts per client of the branch; clients with no such waybill are absent.
        Return ListaDe(Of ClientesPorVerificar)("SELECT c.Cliente, u.Nome, COUNT(*) AS Numero" & ComCliente & "WHERE date(c.Data) = date(@Dia) AND u.Filial = @Filial AND " &
                                                PorVerificar & " GROUP BY c.Cliente, u.Nome ORDER BY c.Cliente", "Empresa", Empresa, "Filial", Filial, "Dia", Dia)
    End Function

#End Region

#Region "Tracking and client updates"

    ''' <summary>
    ''' Events joined to their waybill; the text ends in WHERE.
    ''' </summary>
    Private Const Estados As String = "SELECT e.* FROM CP_Estados e JOIN Cartas_Porte c ON c.Serie = e.Serie AND c.Carta_Porte = e.Carta_Porte WHERE "

    Private Shared Function ListaEstados(Condicao As String, ParamArray args As Object()) As List(Of clsCP_Estados)
        ' Appends the caller's condition and sorts by event time, then ID.
        Return ListaDe(Of clsCP_Estados)(Estados & Condicao & " ORDER BY e.Data, e.ID", args)
    End Function

    Public Function TrackingClienteReferencia(Cliente As String, Referencia As String) As List(Of clsCP_Estados)
        ' The client's own waybills with exactly that reference.
        Return ListaEstados("c.Cliente = @Cliente AND c.ReferenciaCliente = @Referencia", "Cliente", Cliente, "Referencia", Referencia)
    End Function

    Public Function TrackingClienteAWB(Cliente As String, AWB As String) As List(Of clsCP_Estados)
        Return ListaEstados("c.Cliente = @Cliente AND " & DoAWB, "Cliente", Cliente, "AWB", AWB)
    End Function

    Public Function TrackingAWBCodigoPostal(AWB As String, CodigoPostal As String) As List(Of clsCP_Estados)
        ' Both the number and the recipient postcode must match.
        Return ListaEstados(DoAWB & " AND c.CodigoPostalDestinatario = @CodigoPostal", "AWB", AWB, "CodigoPostal", CodigoPostal)
    End Function

    ''' <summary>The waybill found by its number, or by the client's reference, with the postcode when given; Nothing when none matches.</summary>
    Public Function TrackingAWB(CP As String, CodigoPostal As String, Referencia As String, Cliente As String) As TrackingCartaPorte
        Dim args = Valores("AWB", CP, "CodigoPostal", CodigoPostal, "Referencia", Referencia, "Cliente", Cliente)
        ' The waybill is found by its own or external number, or by the client plus reference. A
        ' null or empty postcode turns the postcode test off.
        Const Condicao As String = "(" & DoAWB & " OR (c.Cliente = @Cliente AND c.ReferenciaCliente = @Referencia)) " &
            "AND (IFNULL(@CodigoPostal, '') = '' OR c.CodigoPostalDestinatario = @CodigoPostal)"
        Dim umTracking = FichaDe(Of TrackingCartaPorte)("SELECT c.* FROM Cartas_Porte c WHERE " & Condicao, args)
        ' Events are then read by the waybill's own number, which also covers a match made through
        ' the external number or the reference.
        If umTracking IsNot Nothing Then umTracking.Estados = ListaEstados("c.CartaPorte = @Numero", "Numero", umTracking.CartaPorte)
        Return umTracking
    End Function

    Public Function TrackingAWB(AWB As String) As List(Of clsCP_Estados)
        Return ListaEstados(DoAWB, "AWB", AWB)
    End Function

    Public Function TrackingAWBReferencia(AWB As String, Referencia As String) As List(Of clsCP_Estados)
        Return ListaEstados(DoAWB & " AND c.ReferenciaCliente = @Referencia", "AWB", AWB, "Referencia", Referencia)
    End Function

    ''' <summary>
    ''' Joins each waybill to its event with the highest ID, not the latest Data. A waybill with no
    ''' events is dropped by this inner join.
    ''' </summary>
    Private Const UltimoEstado As String = "JOIN CP_Estados e ON e.ID = (SELECT MAX(ID) FROM CP_Estados WHERE Serie = c.Serie AND Carta_Porte = c.Carta_Porte) "

    ''' <summary>The client's waybills with a status event newer than the last one notified, with that event.</summary>
    Public Function ListaPorNotificar(Cliente As String) As List(Of NotificacaoTracking)
        ' A waybill is listed when it has no CP_Notificacoes row, or when its latest event ID is
        ' above the stored one. With 120 stored, a latest ID of 125 lists it and 120 does not.
        Return ListaDe(Of NotificacaoTracking)("SELECT c.ID, c.CartaPorte, c.ReferenciaCliente, c.EmailDestinatario, e.Estado, e.Data FROM Cartas_Porte c " & UltimoEstado &
            "LEFT JOIN CP_Notificacoes n ON n.CartaPorte = c.ID WHERE c.Cliente = @Cliente AND (n.UltimoEstado IS NULL OR e.ID > n.UltimoEstado) ORDER BY e.Data",
            "Cliente", Cliente)
    End Function

    Public Sub RegistarNotificacao(AWBs As List(Of Guid))
        ' Stores, for each waybill in the list, the ID of its latest event at the time of the
        ' call; INSERT OR REPLACE overwrites the earlier mark. Waybills with no events get no row.
        Executar("INSERT OR REPLACE INTO CP_Notificacoes (CartaPorte, UltimoEstado, Data) SELECT c.ID, e.ID, @Agora FROM Cartas_Porte c " & UltimoEstado &
                 "WHERE c.ID IN (@AWBs)", "AWBs", AWBs, "Agora", Now)
    End Sub

    Public Function verificaCartasPorteEstado(CartasPorte As List(Of String)) As List(Of CartaPorteEstado)
        ' The current state of each number given; unknown numbers are absent.
        Return ListaDe(Of CartaPorteEstado)("SELECT CartaPorte, Estado FROM Cartas_Porte WHERE CartaPorte IN (@CPs) ORDER BY CartaPorte", "CPs", CartasPorte)
    End Function

    Public Function ListaAtualizacaoEstados(cliente As String, Data As Date) As List(Of clsCP_Estados)
        ' Events with Data at or after the moment given, compared with the time of day, not just
        ' the day.
        Return ListaEstados("c.Cliente = @Cliente AND e.Data >= @Data", "Cliente", cliente, "Data", Data)
    End Function

    Public Function ListaAtualizacaoPODs(cliente As String, Data As Date) As List(Of ItemURL)
        ' Proofs of delivery recorded from Data on.
        Return ListaDe(Of ItemURL)("SELECT c.CartaPorte, p.URL, p.Data FROM CP_PODs p JOIN Cartas_Porte c ON c.Serie = p.Serie AND c.Carta_Porte = p.Carta_Porte " &
                                   "WHERE c.Cliente = @Cliente AND p.Data >= @Data ORDER BY p.Data", "Cliente", cliente, "Data", Data)
    End Function

    Public Function ListaAtualizacaoDACs(cliente As String, Data As Date) As List(Of ItemURL)
        ' Only documents that have a URL, taken by the time they were last changed.
        Return ListaDe(Of ItemURL)("SELECT c.CartaPorte, d.URL, d.DataAlteracao AS Data FROM CP_DACs d JOIN Cartas_Porte c ON c.Serie = d.Serie AND c.Carta_Porte = d.Carta_Porte " &
                                   "WHERE c.Cliente = @Cliente AND d.URL IS NOT NULL AND d.DataAlteracao >= @Data ORDER BY d.DataAlteracao", "Cliente", cliente, "Data", Data)
    End Function

#End Region

#Region "Follow-up"

    Private Shared Sub GravarSeguimento(Condicao As String, Observacoes As String, ErroFaturacao As Boolean, AcompanhamentoManual As Boolean, EnvioUrgente As Boolean, Operador As String, ParamArray args As Object())
        ' One follow-up row per waybill. The insert takes the ID of each waybill matching
        ' Condicao, and ON CONFLICT on CartaPorte overwrites every field of an existing row, so
        ' each call replaces all flags and notes. Nothing is written when no waybill matches.
        Executar("INSERT INTO CP_Seguimento (CartaPorte, Observacoes, ErroFaturacao, AcompanhamentoManual, EnvioUrgente, Operador, Data) " &
                 "SELECT ID, @Observacoes, @ErroFaturacao, @AcompanhamentoManual, @EnvioUrgente, @Operador, @Agora FROM Cartas_Porte WHERE " & Condicao &
                 " ON CONFLICT (CartaPorte) DO UPDATE SET Observacoes = excluded.Observacoes, ErroFaturacao = excluded.ErroFaturacao, " &
                 "AcompanhamentoManual = excluded.AcompanhamentoManual, EnvioUrgente = excluded.EnvioUrgente, Operador = excluded.Operador, Data = excluded.Data",
                 Valores("Observacoes", Observacoes, "ErroFaturacao", ErroFaturacao, "AcompanhamentoManual", AcompanhamentoManual, "EnvioUrgente", EnvioUrgente,
                         "Operador", Operador, "Agora", Now).Concat(args).ToArray())
    End Sub

    Public Sub AlterarObservacoes(CartaPorte As String, Observacoes As String, ErroFaturacao As Boolean, AcompanhamentoManual As Boolean, ServicoFaturacao As String, EnvioUrgente As Boolean, Operador As String)
        EmTransacao(Sub()
                        ' Here the waybill is matched by its number. Its billing service is then
                        ' set on the waybill itself, in the same transaction.
                        GravarSeguimento("CartaPorte = @CP", Observacoes, ErroFaturacao, AcompanhamentoManual, EnvioUrgente, Operador, "CP", CartaPorte)
                        Executar("UPDATE Cartas_Porte SET ServicoFaturacao = @ServicoFaturacao WHERE CartaPorte = @CP", "CP", CartaPorte, "ServicoFaturacao", ServicoFaturacao)
                    End Sub)
    End Sub

    Public Sub AlterarSeguimentoObservacoes(ID As String, Observacoes As String, Erro_Faturacao As Boolean, AcompanhamentoManual As Boolean, EnvioUrgente As Boolean, Operador As String)
        ' Same write as above, but the waybill is matched by its lower-cased ID.
        GravarSeguimento("ID = LOWER(@ID)", Observacoes, Erro_Faturacao, AcompanhamentoManual, EnvioUrgente, Operador, "ID", ID)
    End Sub

    ''' <summary>The waybills on their way (not open, cancelled or delivered) that match the filters; empty texts and False flags filter nothing.</summary>
    Public Function Ver_CP_Seguimentos(Servico As String, Datas As Boolean, Data_Inicio As DateTime, Data_Fim As DateTime, Empresa As String, EnviosUrgentes As Boolean, Zona As String, Incidencias As Boolean) As List(Of clsCliente_Cartas_Porte)
        ' With EnviosUrgentes on, the follow-up row must have EnvioUrgente = 1, so waybills with
        ' no such row drop out. Zona needs a Zonas_Paises row for the service, destination country
        ' and zone whose client is empty or the waybill's own. Incidencias keeps waybills whose
        ' event with the highest ID has a state with a TipoIncidencia.
        Return ListaDe(Of clsCliente_Cartas_Porte)(Seguimento & EmSeguimento & " AND " & DaEmpresa & " AND (@EnviosUrgentes = 0 OR g.EnvioUrgente = 1) " &
            "AND (IFNULL(@Zona, '') = '' OR EXISTS (SELECT 1 FROM Zonas_Paises z WHERE z.Servico = c.Servico AND z.Pais = c.PaisDestinatario AND z.Zona = @Zona AND IFNULL(z.Cliente, '') IN ('', c.Cliente))) " &
            "AND (@Incidencias = 0 OR EXISTS (SELECT 1 FROM CP_Estados e JOIN Estados t ON t.Estado = e.Estado WHERE t.TipoIncidencia IS NOT NULL " &
            "AND e.ID = (SELECT MAX(ID) FROM CP_Estados WHERE Serie = c.Serie AND Carta_Porte = c.Carta_Porte))) ORDER BY c.Data, c.CartaPorte",
            "Servico", Servico, "Datas", Datas, "Data_Inicio", Data_Inicio, "Data_Fim", Data_Fim, "Empresa", Empresa, "EnviosUrgentes", EnviosUrgentes,
            "Zona", Zona, "Incidencias", Incidencias)
    End Function

    Public Function Ver_CP_SeguimentosReclamadas(Servico As String, Datas As Boolean, Data_Inicio As DateTime, Data_Fim As DateTime, Empresa As String) As List(Of clsCliente_Cartas_Porte)
        ' Same base filters, limited to waybills with at least one complaint, matched by text
        ' number.
        Return ListaDe(Of clsCliente_Cartas_Porte)(Seguimento & EmSeguimento & " AND " & DaEmpresa &
            " AND EXISTS (SELECT 1 FROM Reclamacoes r WHERE r.Carta_Porte = c.CartaPorte) ORDER BY c.Data, c.CartaPorte",
            "Servico", Servico, "Datas", Datas, "Data_Inicio", Data_Inicio, "Data_Fim", Data_Fim, "Empresa", Empresa)
    End Function

    Public Function Ver_CP_Seguimentos_Cliente(Cliente As String, Datas As Boolean, Data_Inicio As DateTime, Data_Fim As DateTime) As List(Of clsServico_Cartas_Porte)
        ' An empty @Servico turns EmSeguimento's service test off, and no company filter applies.
        Return ListaDe(Of clsServico_Cartas_Porte)("SELECT c.Servico, c.CartaPorte, c.Data, c.Estado, c.NomeDestinatario FROM Cartas_Porte c WHERE c.Cliente = @Cliente AND " &
            EmSeguimento & " ORDER BY c.Servico, c.Data", "Cliente", Cliente, "Servico", "", "Datas", Datas, "Data_Inicio", Data_Inicio, "Data_Fim", Data_Fim)
    End Function

    Public Function ListaAbertas() As List(Of clsCliente_Cartas_Porte)
        ' Open waybills of every client, with their follow-up columns.
        Return ListaDe(Of clsCliente_Cartas_Porte)(Seguimento & "c.Estado = 'Aberta' ORDER BY c.Data, c.CartaPorte")
    End Function

#End Region

#Region "COD and DAC"

    ''' <summary>The lines of the waybills with the flag (COD: Contra_Reembolso, DAC: Pedido_Documento) and their record in the table, for the company.</summary>
    Private Shared Function Linhas(TabelaRegisto As String, Flag As String, Colunas As String, Condicao As String) As String
        ' Colunas is pasted just before d.Envio, so it must end with a comma, as in "c.Valor,".
        ' The left join keeps flagged waybills with no record yet; their d.Envio is null and their
        ' Assinado reads 0. DaEmpresa needs @Empresa. Rows are sorted by client and date.
        Return $"SELECT c.Serie, c.Carta_Porte, c.CartaPorte, c.Cliente, u.Nome, c.Data, {Colunas} d.Envio, d.DataEnvio, IFNULL(d.Assinado, 0) AS Assinado" & ComCliente &
            $"LEFT JOIN {TabelaRegisto} d ON d.Serie = c.Serie AND d.Carta_Porte = c.Carta_Porte WHERE c.{Flag} = 1 AND " & DaEmpresa & $" AND {Condicao} ORDER BY c.Cliente, c.Data"
    End Function

    Private Shared Function LinhaCOD(Condicao As String) As String
        Return Linhas("CP_CODs", "Contra_Reembolso", "c.Valor,", Condicao)
    End Function

    Private Shared Function LinhaDAC(Condicao As String) As String
        Return Linhas("CP_DACs", "Pedido_Documento", "d.URL,", Condicao)
    End Function

    ''' <summary>
    ''' Not in any sent batch: no record yet, or a record with no Envio.
    ''' </summary>
    Private Const Aberta As String = "d.Envio IS NULL"
    ''' <summary>
    ''' Sent in a batch but not yet signed.
    ''' </summary>
    Private Const PorAssinar As String = "d.Envio IS NOT NULL AND IFNULL(d.Assinado, 0) = 0"
    ''' <summary>
    ''' The lines of one batch, by the ID that Enviar returned.
    ''' </summary>
    Private Const DoEnvio As String = "d.Envio = @ID"

    ''' <summary>Sets the waybill's flag and creates its record (operator and date).</summary>
    Private Shared Sub Adicionar(TabelaRegisto As String, Flag As String, Serie As String, Carta_Porte As Integer, Operador As String, Optional Valor As Decimal? = Nothing)
        EmTransacao(Sub()
                        ' Sets the flag. IFNULL(@Valor, Valor) keeps the current Valor when none
                        ' is given, as for a DAC.
                        Executar($"UPDATE Cartas_Porte SET {Flag} = 1, Valor = IFNULL(@Valor, Valor) WHERE " & DaCarta, "Serie", Serie, "Carta_Porte", Carta_Porte, "Valor", Valor)
                        ' Upsert on series and number: adding again refreshes the operator and
                        ' date and leaves the batch columns untouched.
                        Executar($"INSERT INTO {TabelaRegisto} (Serie, Carta_Porte, Operador, Data) VALUES (@Serie, @Carta_Porte, @Operador, @Agora) " &
                                 "ON CONFLICT (Serie, Carta_Porte) DO UPDATE SET Operador = excluded.Operador, Data = excluded.Data",
                                 "Serie", Serie, "Carta_Porte", Carta_Porte, "Operador", Operador, "Agora", Now)
                    End Sub)
    End Sub

    ''' <summary>Clears the waybill's flag (and sets Valor, when given) and deletes its record.</summary>
    Private Shared Sub Retirar(TabelaRegisto As String, Flag As String, Serie As String, Carta_Porte As Integer, Operador As String, Optional Valor As Decimal? = Nothing)
        EmTransacao(Sub()
                        ' Cancelling a COD passes 0, so Valor becomes 0; cancelling a DAC passes
                        ' nothing, so Valor is kept.
                        Executar($"UPDATE Cartas_Porte SET {Flag} = 0, Valor = IFNULL(@Valor, Valor) WHERE " & DaCarta, "Serie", Serie, "Carta_Porte", Carta_Porte, "Valor", Valor)
                        Executar($"DELETE FROM {TabelaRegisto} WHERE " & DaCarta, "Serie", Serie, "Carta_Porte", Carta_Porte)
                        ' Substring(3) drops the "CP_" prefix, so "CP_CODs" logs "CODs anulado".
                        RegistarLog(DaCarta, Operador, $"{TabelaRegisto.Substring(3)} anulado", "Serie", Serie, "Carta_Porte", Carta_Porte)
                    End Sub)
    End Sub

    ''' <summary>Puts the lines in a new batch sent to the clients and returns the batch's ID.</summary>
    Private Shared Function Enviar(TabelaRegisto As String, Linhas As IEnumerable(Of Object)) As Guid
        ' One batch ID is shared by every line. The upsert sets Envio and DataEnvio, moving each
        ' line from Aberta to PorAssinar, and it also works for lines with no record yet.
        Dim ID = Guid.NewGuid()
        EmTransacao(Sub()
                        For Each umaLinha In Linhas
                            Executar($"INSERT INTO {TabelaRegisto} (Serie, Carta_Porte, Envio, DataEnvio) VALUES (@Serie, @Carta_Porte, @ID, @Agora) " &
                                     "ON CONFLICT (Serie, Carta_Porte) DO UPDATE SET Envio = excluded.Envio, DataEnvio = excluded.DataEnvio", "ID", ID, "Agora", Now, umaLinha)
                        Next
                    End Sub)
        Return ID
    End Function

    Public Sub AdicionarCartaPorteCOD(Serie As String, Carta_Porte As Integer, Valor As Decimal, Operador As String)
        Adicionar("CP_CODs", "Contra_Reembolso", Serie, Carta_Porte, Operador, Valor)
    End Sub

    Public Sub AnularCartaPorteCOD(Serie As String, Carta_Porte As Integer, Operador As String)
        Retirar("CP_CODs", "Contra_Reembolso", Serie, Carta_Porte, Operador, 0D)
    End Sub

    Public Sub AdicionarCartaPorteDAC(Serie As String, Carta_Porte As Integer, Operador As String)
        Adicionar("CP_DACs", "Pedido_Documento", Serie, Carta_Porte, Operador)
    End Sub

    Public Sub AnularCartaPorteDAC(Serie As String, Carta_Porte As Integer, Operador As String)
        Retirar("CP_DACs", "Pedido_Documento", Serie, Carta_Porte, Operador)
    End Sub

    ''' <summary>The COD waybills not yet sent to the client, with the client's branch (Filial).</summary>
    Public Function getCartasPorteCOD() As DataTable
        ' An empty Empresa lets every company through; the client's branch is added to the
        ' columns.
        Return Tabela(Linhas("CP_CODs", "Contra_Reembolso", "c.Valor, u.Filial,", Aberta), "Empresa", "")
    End Function

    Public Function Ver_Cartas_Portes_CODs_Cartas(ID As Guid) As DataTable
        ' The lines of one sent batch, of any company.
        Return Tabela(LinhaCOD(DoEnvio), "ID", ID, "Empresa", "")
    End Function

    Public Function Ver_Cartas_Portes_DACs_Cartas(ID As Guid) As DataTable
        Return Tabela(LinhaDAC(DoEnvio), "ID", ID, "Empresa", "")
    End Function

    Public Function Registar_Envio_Cartas_Portes_CODs(Lista As List(Of clsCliente_Carta_Porte_CODs)) As Guid
        ' A List of clsCliente_Carta_Porte_CODs is accepted as IEnumerable(Of Object) through
        ' covariance.
        Return Enviar("CP_CODs", Lista)
    End Function

    Public Function Registar_Envio_Cartas_Portes_DACs(Lista As List(Of clsCliente_Carta_Porte_DACs)) As Guid
        Return Enviar("CP_DACs", Lista)
    End Function

    Public Function Ver_Cartas_Portes_CODs_Abertas(Empresa As String) As List(Of clsCliente_Carta_Porte_CODs)
        Return ListaDe(Of clsCliente_Carta_Porte_CODs)(LinhaCOD(Aberta), "Empresa", Empresa)
    End Function

    Public Function Ver_Cartas_Portes_CODs_Abertas_Exportar(Empresa As String) As DataTable
        Return Tabela(LinhaCOD(Aberta), "Empresa", Empresa)
    End Function

    Public Function Ver_Cartas_Portes_CODs_Falta_Assinatura(Empresa As String) As List(Of clsCliente_Carta_Porte_CODs)
        Return ListaDe(Of clsCliente_Carta_Porte_CODs)(LinhaCOD(PorAssinar), "Empresa", Empresa)
    End Function

    Public Function Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(Empresa As String) As DataTable
        Return Tabela(LinhaCOD(PorAssinar), "Empresa", Empresa)
    End Function

    Public Function Ver_Cartas_Portes_DACs_Abertas(Empresa As String) As List(Of clsCliente_Carta_Porte_DACs)
        Return ListaDe(Of clsCliente_Carta_Porte_DACs)(LinhaDAC(Aberta), "Empresa", Empresa)
    End Function

    Public Function Ver_Cartas_Portes_DACs_Abertas_Exportar(Empresa As String) As DataTable
        Return Tabela(LinhaDAC(Aberta), "Empresa", Empresa)
    End Function

    Public Function Ver_Cartas_Portes_DACs_Falta_Assinatura(Empresa As String) As List(Of clsCliente_Carta_Porte_DACs)
        Return ListaDe(Of clsCliente_Carta_Porte_DACs)(LinhaDAC(PorAssinar), "Empresa", Empresa)
    End Function

    Public Sub Alterar_Carta_Porte_CODs(umaCarta_Porte As clsCarta_Porte_CODs)
        EmTransacao(Sub()
                        ' The amount is kept on the waybill, and the signature and notes on the
                        ' COD record, so both are updated together.
                        Executar("UPDATE Cartas_Porte SET Valor = @Valor WHERE " & DaCarta, umaCarta_Porte)
                        Executar("UPDATE CP_CODs SET Assinado = @Assinado, Observacoes = @Observacoes WHERE " & DaCarta, umaCarta_Porte)
                    End Sub)
    End Sub

    Public Sub Alterar_Carta_Porte_DACs(umaCarta_Porte As clsCarta_Porte_DACs)
        ' DataAlteracao is the column ListaAtualizacaoDACs filters on, so a change here that has a
        ' URL reaches that feed.
        Executar("UPDATE CP_DACs SET Assinado = @Assinado, URL = @URL, Observacoes = @Observacoes, DataAlteracao = @Agora WHERE " & DaCarta, "Agora", Now, umaCarta_Porte)
    End Sub

    ''' <summary>Records the e-mail sent to the clients about the COD lines and returns its ID.</summary>
    Public Function RegistarEmailCartasPortesCODs(Lista As List(Of clsCliente_Carta_Porte_CODs)) As Guid
        ' One e-mail ID is shared by all lines; each line is stored with its series, number and
        ' client.
        Dim ID = Guid.NewGuid()
        EmTransacao(Sub()
                        For Each umaLinha In Lista
                            Executar("INSERT INTO CP_CODs_Emails (ID, Serie, Carta_Porte, Cliente, Data) VALUES (@ID, @Serie, @Carta_Porte, @Cliente, @Agora)",
                                     "ID", ID, "Agora", Now, umaLinha)
                        Next
                    End Sub)
        Return ID
    End Function

#End Region

#Region "Insurance and PODs"

    ''' <summary>
    ''' Insurance fields of the waybill with its CP_Seguros record. The left join keeps waybills
    ''' with no record, giving null values. The text ends in WHERE.
    ''' </summary>
    Private Const Seguro As String = "SELECT c.Serie, c.Carta_Porte, c.CartaPorte, c.Cliente, c.Data, c.Tipo_Mercadoria_Seguro, c.Descricao_Mercadoria_Seguro, " &
        "c.Valor_Mercadoria, s.ValorSeguro, s.ValorSeguroCobrar, c.Estado_Seguro FROM Cartas_Porte c LEFT JOIN CP_Seguros s ON s.Serie = c.Serie AND s.Carta_Porte = c.Carta_Porte WHERE "

    ''' <summary>Stores the insurance decision on the waybill and its insured value (and the charge, when set by hand).</summary>
    Public Sub AceitarCartaPorteSeguroValorManual(Estado_Seguro As String, Serie As String, Carta_Porte As Integer, Operador As String, ValorSeguro As Decimal, ValorSeguroCobrar As Decimal?, Tipo_Mercadoria_Seguro As String, Descricao_Mercadoria_Seguro As String)
        ' One parameter array feeds both statements.
        Dim args = Valores("Estado_Seguro", Estado_Seguro, "Serie", Serie, "Carta_Porte", Carta_Porte, "Operador", Operador, "ValorSeguro", ValorSeguro,
                           "ValorSeguroCobrar", ValorSeguroCobrar, "Tipo", Tipo_Mercadoria_Seguro, "Descricao", Descricao_Mercadoria_Seguro, "Agora", Now)
        EmTransacao(Sub()
                        ' The decision, its operator and its time are stored on the waybill.
                        Executar("UPDATE Cartas_Porte SET Estado_Seguro = @Estado_Seguro, Validacao_Seguro_Operador = @Operador, Data_Validacao_Seguro = @Agora, " &
                                 "Tipo_Mercadoria_Seguro = @Tipo, Descricao_Mercadoria_Seguro = @Descricao WHERE " & DaCarta, args)
                        ' A record conflicting on a unique key is deleted and a new one inserted,
                        ' so columns not listed here, such as DataRegisto, start again from their
                        ' default.
                        Executar("INSERT OR REPLACE INTO CP_Seguros (Serie, Carta_Porte, ValorSeguro, ValorSeguroCobrar, Operador, Data) " &
                                 "VALUES (@Serie, @Carta_Porte, @ValorSeguro, @ValorSeguroCobrar, @Operador, @Agora)", args)
                    End Sub)
    End Sub

    Public Sub AceitarCartaPorteSeguro(Estado_Seguro As String, Serie As String, Carta_Porte As Integer, Operador As String, ValorSeguro As Decimal, Tipo_Mercadoria_Seguro As String, Descricao_Mercadoria_Seguro As String)
        ' No manual charge, so ValorSeguroCobrar is stored as null.
        AceitarCartaPorteSeguroValorManual(Estado_Seguro, Serie, Carta_Porte, Operador, ValorSeguro, Nothing, Tipo_Mercadoria_Seguro, Descricao_Mercadoria_Seguro)
    End Sub

    ''' <summary>The accepted insurances (state "1") not yet registered with the insurer.</summary>
    Public Function Ver_Cartas_Porte_Seguro() As List(Of CartaPorteSeguro)
        ' Through the left join, DataRegisto is also null when no CP_Seguros row exists at all.
        Return ListaDe(Of CartaPorteSeguro)(Seguro & "c.Estado_Seguro = '1' AND s.DataRegisto IS NULL ORDER BY c.Data")
    End Function

    ''' <summary>The insured waybills with no decision yet (state "0" or none).</summary>
    Public Function ver_Cartas_Porte_Seguro_Pendente() As List(Of CartaPorteSeguro)
        Return ListaDe(Of CartaPorteSeguro)(Seguro & "c.Seguro = 1 AND IFNULL(c.Estado_Seguro, '0') IN ('', '0') ORDER BY c.Data")
    End Function

    Public Sub Registar_Seguro(lstCPs As List(Of CartaPorteSeguro))
        ' Sets DataRegisto on each record in one transaction, which takes them out of
        ' Ver_Cartas_Porte_Seguro.
        EmTransacao(Sub() lstCPs.ForEach(Sub(umSeguro) Executar("UPDATE CP_Seguros SET DataRegisto = @Agora WHERE " & DaCarta, "Agora", Now, umSeguro)))
    End Sub

    ''' <summary>The insurances decided in the period for the cargo type (empty = every type).</summary>
    Public Function ListaHistoricoSeguros(TipologiaCarga As String, DataInicio As Date, DataFim As Date) As List(Of clsHistoricoSeguro)
        ' s.Data IS NOT NULL keeps only waybills with an insurance record; days are compared with
        ' both ends included.
        Return ListaDe(Of clsHistoricoSeguro)(Seguro & "s.Data IS NOT NULL AND (IFNULL(@Tipo, '') = '' OR c.Tipo_Mercadoria_Seguro = @Tipo) " &
                                              "AND date(s.Data) BETWEEN date(@DataInicio) AND date(@DataFim) ORDER BY s.Data",
                                              "Tipo", TipologiaCarga, "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

    Public Sub Registar_Provas_Entrega(Empresa As String, Carta_Porte_Ext As String, URL As String)
        ' Takes series and number from a waybill with this carrier, in any case, and this external
        ' number. LIMIT 1 keeps a single row if several match; no match writes nothing.
        Executar("INSERT INTO CP_PODs (ID, Serie, Carta_Porte, URL, Data) SELECT @ID, Serie, Carta_Porte, @URL, @Agora FROM Cartas_Porte " &
                 "WHERE LOWER(Empresa_Externa) = LOWER(@Empresa) AND Num_Carta_Porte_Ext = @Ext LIMIT 1",
                 "ID", Guid.NewGuid(), "URL", URL, "Agora", Now, "Empresa", Empresa, "Ext", Carta_Porte_Ext)
    End Sub

    Public Sub Registar_Provas_Entrega_Int(Serie As String, Carta_Porte As String, Assinatura As String, URL As String)
        ' CInt throws InvalidCastException when Carta_Porte is not numeric text.
        Executar("INSERT INTO CP_PODs (ID, Serie, Carta_Porte, Assinatura, URL, Data) VALUES (@ID, @Serie, @Carta_Porte, @Assinatura, @URL, @Agora)",
                 "ID", Guid.NewGuid(), "Serie", Serie, "Carta_Porte", CInt(Carta_Porte), "Assinatura", Assinatura, "URL", URL, "Agora", Now)
    End Sub

    Public Function getPODsDigitais() As List(Of PODDigital)
        ' Every stored proof, with its waybill number, oldest first.
        Return ListaDe(Of PODDigital)("SELECT p.ID, c.CartaPorte, p.Assinatura, p.URL, p.Data FROM CP_PODs p " &
                                      "JOIN Cartas_Porte c ON c.Serie = p.Serie AND c.Carta_Porte = p.Carta_Porte ORDER BY p.Data")
    End Function

    Public Sub EliminarPODsDigitais(Pods As List(Of Guid))
        ' Deletes the listed proofs by ID.
        Executar("DELETE FROM CP_PODs WHERE ID IN (@Pods)", "Pods", Pods)
    End Sub

#End Region

End Class
