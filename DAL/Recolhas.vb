''' <summary>
''' Pickups (Recolhas) with their volumes, pickup and delivery addresses and history of states and
''' couriers (RecolhasHistorico). Pending means state Nova or Atribuida.
''' </summary>
Public Class Recolhas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Recolhas

    Public Shared Function GetInstance() As Recolhas
        Return Instancia
    End Function

    ''' <summary>
    ''' Built once from the integer values of Nova and Atribuida. NumeroRecolhasPendentes and
    ''' getEstafetaRecolhas both splice it into their SQL.
    ''' </summary>
    Private Shared ReadOnly Pendentes As String = $"Estado IN ({CInt(RecolhaEstados.Nova)}, {CInt(RecolhaEstados.Atribuida)})"

    Private Shared Function ListaRecolhas(Condicao As String, ParamArray args As Object()) As List(Of Recolha)
        ' Condicao is spliced into the SQL, and args holds its parameters as name and value pairs.
        ' Results are sorted by requested date, then by number.
        Dim lst = ListaDe(Of Recolha)("SELECT * FROM Recolhas WHERE " & Condicao & " ORDER BY DataRecolhaPedida, Numero", args)
        ' Each pickup found triggers two dalOperacoes.Morada calls and one volumes query, so
        ' larger lists mean proportionally more queries.
        For Each umaRecolha In lst
            umaRecolha.MoradaRecolha = dalOperacoes.Morada(umaRecolha.ID, "Recolha")
            umaRecolha.MoradaEntrega = dalOperacoes.Morada(umaRecolha.ID, "Entrega")
            umaRecolha.Volumes = ListaDe(Of RecolhaVolume)("SELECT Tipo, Descricao, Peso, Volumes FROM RecolhasVolumes WHERE Recolha = @ID", umaRecolha)
        Next
        Return lst
    End Function

    Private Shared Sub Historico(Recolha As Guid, Operador As String, Motivo As String)
        ' Copies the pickup's current Estado and Estafeta from its own row, so it must run after
        ' the change it records. If no row has this ID, INSERT...SELECT adds nothing.
        Executar("INSERT INTO RecolhasHistorico (Recolha, Data, Operador, Estado, Estafeta, Motivo) SELECT ID, @Agora, @Operador, Estado, Estafeta, @Motivo " &
                 "FROM Recolhas WHERE ID = @Recolha", "Recolha", Recolha, "Agora", Now, "Operador", Operador, "Motivo", Motivo)
    End Sub

    ''' <summary>
    ''' Stores a new pickup; one without a number is numbered in the series given (Serie + counter), and
    ''' one without a courier gets the route's default courier.
    ''' </summary>
    Private Shared Sub Gravar(umaRecolha As Recolha, Serie As String)
        ' The ID, number, header row, addresses, volumes and first history line are all written
        ' inside one EmTransacao call.
        EmTransacao(Sub()
                        If umaRecolha.ID = Guid.Empty Then umaRecolha.ID = Guid.NewGuid()
                        ' Example: Serie 'R' with counter value 42 gives 'R000042'. Each series
                        ' has its own counter, RecolhasR or RecolhasRE. Values above 999999 just
                        ' get more digits.
                        If String.IsNullOrEmpty(umaRecolha.Numero) Then umaRecolha.Numero = Serie & ProximoValor("Recolhas" & Serie).ToString("000000")
                        ' Data is the creation time and overwrites any value the caller set.
                        umaRecolha.Data = Now
                        ' When Estafeta is NULL, IFNULL falls back to the route's courier in
                        ' RecolhasRotasEstafetas. If the route has no row there, or Rota is NULL,
                        ' the column stays NULL.
                        Executar("INSERT INTO Recolhas (ID, Numero, Estado, Tipo, Cliente, Filial, Empresa, DataRecolhaPedida, RecolhaExt, ServicoMarcado, NCaixasMarcadas, " &
                                 "Carta_Porte, Estafeta, Rota, Operador, Observacoes, Data) VALUES (@ID, @Numero, @Estado, @Tipo, @Cliente, @Filial, @Empresa, @DataRecolhaPedida, " &
                                 "@RecolhaExt, @ServicoMarcado, @NCaixasMarcadas, @Carta_Porte, IFNULL(@Estafeta, (SELECT Estafeta FROM RecolhasRotasEstafetas WHERE Rota = @Rota)), " &
                                 "@Rota, @Operador, @Observacoes, @Data)", umaRecolha)
                        GravarDetalhe(umaRecolha)
                        ' Runs after the insert, so the first history line records the courier
                        ' that the INSERT chose, including the route default.
                        Historico(umaRecolha.ID, umaRecolha.Operador, Nothing)
                    End Sub)
    End Sub

    Private Shared Sub GravarDetalhe(umaRecolha As Recolha)
        dalOperacoes.GravarMorada(umaRecolha.ID, "Recolha", umaRecolha.MoradaRecolha)
        dalOperacoes.GravarMorada(umaRecolha.ID, "Entrega", umaRecolha.MoradaEntrega)
        ' Volumes are replaced as a whole: every existing row is deleted, then the current list is
        ' written. A Nothing list leaves the pickup with no volumes.
        Executar("DELETE FROM RecolhasVolumes WHERE Recolha = @ID", umaRecolha)
        For Each umVolume In If(umaRecolha.Volumes, New List(Of RecolhaVolume))
            ' Recolha is passed explicitly as the pickup's ID; the other columns come from
            ' umVolume.
            Executar("INSERT INTO RecolhasVolumes (Recolha, Tipo, Descricao, Peso, Volumes) VALUES (@Recolha, @Tipo, @Descricao, @Peso, @Volumes)", "Recolha", umaRecolha.ID, umVolume)
        Next
    End Sub

    Public Sub Inserir(umaRecolha As Recolha)
        ' Inserir, RegistarRecolha and RegistarRecolhaExterna all number in the R series.
        Gravar(umaRecolha, "R")
    End Sub

    ''' <summary>Stores a pickup like Inserir, numbered in the separate RE series.</summary>
    Public Sub InserirRE(umaRecolha As Recolha)
        Gravar(umaRecolha, "RE")
    End Sub

    Public Sub Alterar(umaRecolha As Recolha)
        EmTransacao(Sub()
                        ' Numero, Operador and Data stay as they are. No history line is written,
                        ' even though Estado and Estafeta can change here, unlike in AlterarEstado
                        ' and AtribuirEstafeta.
                        Executar("UPDATE Recolhas SET Estado = @Estado, Tipo = @Tipo, Cliente = @Cliente, Filial = @Filial, Empresa = @Empresa, " &
                                 "DataRecolhaPedida = @DataRecolhaPedida, RecolhaExt = @RecolhaExt, ServicoMarcado = @ServicoMarcado, NCaixasMarcadas = @NCaixasMarcadas, " &
                                 "Carta_Porte = @Carta_Porte, Estafeta = @Estafeta, Rota = @Rota, Observacoes = @Observacoes WHERE ID = @ID", umaRecolha)
                        ' Addresses and volumes are rewritten in the same transaction as the
                        ' header.
                        GravarDetalhe(umaRecolha)
                    End Sub)
    End Sub

    Public Function Ficha(ID As Guid) As Recolha
        Return ListaRecolhas("ID = @ID", "ID", ID).FirstOrDefault()
    End Function

    Public Function Ficha(Numero As String) As Recolha
        Return ListaRecolhas("Numero = @Numero", "Numero", Numero).FirstOrDefault()
    End Function

    ''' <summary>
    ''' A NULL or empty Empresa turns off the company filter, so passing "" returns the pickups of
    ''' every company.
    ''' </summary>
    Private Const FilialTipoEmpresa As String = "Filial = @Filial AND Tipo = @Tipo AND (IFNULL(@Empresa, '') = '' OR Empresa = @Empresa)"

    Public Function Lista(Filial As String, Tipo As RecolhaTipos, Empresa As String) As List(Of Recolha)
        Return ListaRecolhas(FilialTipoEmpresa, "Filial", Filial, "Tipo", Tipo, "Empresa", Empresa)
    End Function

    Public Function Lista(Filial As String, Tipo As RecolhaTipos, Empresa As String, DataInicio As Date, DataFim As Date) As List(Of Recolha)
        ' Both bounds compare calendar days of DataRecolhaPedida. Passing one day as both bounds
        ' selects that whole day, which is what the Dia overload does.
        Return ListaRecolhas(FilialTipoEmpresa & " AND date(DataRecolhaPedida) BETWEEN date(@DataInicio) AND date(@DataFim)",
                             "Filial", Filial, "Tipo", Tipo, "Empresa", Empresa, "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

    Public Function Lista(Filial As String, Tipo As RecolhaTipos, Dia As Date) As List(Of Recolha)
        Return Lista(Filial, Tipo, "", Dia, Dia)
    End Function

    Public Function Lista(Cliente As String, DataInicial As Date, DataFinal As Date) As List(Of Recolha)
        Return ListaRecolhas("Cliente = @Cliente AND date(DataRecolhaPedida) BETWEEN date(@DataInicial) AND date(@DataFinal)",
                             "Cliente", Cliente, "DataInicial", DataInicial, "DataFinal", DataFinal)
    End Function

    ''' <summary>The courier's pickups of the day; with MarcarLido they are marked read by Operador.</summary>
    Public Function Lista(Estafeta As String, Data As Date, MarcarLido As Boolean, Operador As String) As List(Of Recolha)
        ' Matches every pickup of that courier and day, whatever its state.
        Dim lst = ListaRecolhas("Estafeta = @Estafeta AND date(DataRecolhaPedida) = date(@Data)", "Estafeta", Estafeta, "Data", Data)
        If MarcarLido Then
            ' This update also records Operador as OperadorLeitura; MarcarComoLida and
            ' RegistarLeitura set only Lida and DataLeitura.
            Executar("UPDATE Recolhas SET Lida = 1, DataLeitura = @Agora, OperadorLeitura = @Operador WHERE ID IN (@IDs)",
                     "Agora", Now, "Operador", Operador, "IDs", lst.Select(Function(x) x.ID).ToList())
            ' Mirrors the update on the returned objects so callers see Lida without reading
            ' again. DataLeitura and OperadorLeitura are not set on these objects.
            lst.ForEach(Sub(x) x.Lida = True)
        End If
        Return lst
    End Function

    Public Function Lista(Recolhas As List(Of String), Operador As String) As List(Of Recolha)
        ' Selects pickups by their Numero, not by ID.
        Return ListaRecolhas("Numero IN (@Recolhas)", "Recolhas", Recolhas)
    End Function

    Public Sub RegistarRecolha(umaRecolha As Recolha)
        ' An Estado of zero, the value of an unset enum property, becomes Nova before the pickup
        ' is stored.
        If umaRecolha.Estado = 0 Then umaRecolha.Estado = RecolhaEstados.Nova
        Gravar(umaRecolha, "R")
    End Sub

    Public Sub AlterarEstado(Recolha As Guid, Operador As String, Motivo As String, Estado As RecolhaEstados)
        EmTransacao(Sub()
                        ' The state change and its history line share one transaction. Historico
                        ' then reads the Estado just written.
                        Executar("UPDATE Recolhas SET Estado = @Estado WHERE ID = @Recolha", "Estado", Estado, "Recolha", Recolha)
                        Historico(Recolha, Operador, Motivo)
                    End Sub)
    End Sub

    Public Function NumeroRecolhasPendentes() As Integer
        Return CInt(Escalar("SELECT COUNT(*) FROM Recolhas WHERE " & Pendentes))
    End Function

    ''' <summary>The pickup waybills (CartaPorteRecolha) not yet exported (Recolha_Exportada, or marked by bllCartas_Porte.RegistarRecolhaExportacao).</summary>
    Public Function getRecolhasTransportaPorExportar() As List(Of clsCartas_Porte)
        ' A pickup waybill counts as exported if Recolha_Exportada is set or it has any row in
        ' CP_Exportacoes; a NULL flag counts as not exported.
        Return ListaDe(Of clsCartas_Porte)("SELECT * FROM Cartas_Porte c WHERE CartaPorteRecolha = 1 AND IFNULL(Recolha_Exportada, 0) = 0 " &
                                           "AND NOT EXISTS (SELECT 1 FROM CP_Exportacoes x WHERE x.ID = c.ID) ORDER BY Data")
    End Function

    ''' <summary>Stores the pickup that a waybill from an outside system asks for: at the sender's address, for the waybill's packages.</summary>
    Public Sub RegistarRecolhaExterna(CartaPorte As clsCartas_Porte)
        ' DataRecolhaPedida falls back to the waybill's Data when Data_Recolha is Nothing. Only
        ' the pickup address is built, so MoradaEntrega is Nothing when GravarDetalhe saves the
        ' addresses.
        Dim umaRecolha As New Recolha With {.Estado = RecolhaEstados.Nova, .Tipo = RecolhaTipos.Cliente, .Cliente = CartaPorte.Cliente,
            .DataRecolhaPedida = If(CartaPorte.Data_Recolha, CartaPorte.Data), .RecolhaExt = CartaPorte.Num_Carta_Porte_Ext, .ServicoMarcado = CartaPorte.Servico,
            .NCaixasMarcadas = CartaPorte.Total_Pacotes, .Carta_Porte = CartaPorte.CartaPorte, .Operador = CartaPorte.Utilizador,
            .MoradaRecolha = New clsMorada With {.Nome = CartaPorte.NomeRemetente, .Morada1 = CartaPorte.Morada1Remetente, .CodigoPostal = CartaPorte.CodigoPostalRemetente,
                .Cidade = CartaPorte.CidadeRemetente, .Pais = CartaPorte.PaisRemetente, .Telefone = CartaPorte.TelefoneRemetente, .Email = CartaPorte.EmailRemetente}}
        ' Neither Estafeta nor Rota is set, so the default-courier lookup in Gravar matches no
        ' route and Estafeta stays NULL.
        Gravar(umaRecolha, "R")
    End Sub

    Public Function getTiposVolume() As List(Of RecolhaVolume)
        Return ListaDe(Of RecolhaVolume)("SELECT * FROM RecolhasTiposVolume ORDER BY Tipo")
    End Function

    ''' <summary>Gives the pickup (when named) its courier; PorDefeito also makes him the route's default courier.</summary>
    Public Sub AtribuirEstafeta(registo As AtribuirRecolhaEstafeta)
        EmTransacao(Sub()
                        If registo.PorDefeito Then
                            ' INSERT OR REPLACE lets a new default overwrite any existing row that
                            ' conflicts with it on a unique key.
                            Executar("INSERT OR REPLACE INTO RecolhasRotasEstafetas (Rota, Estafeta, Operador, Data) VALUES (@Rota, @Estafeta, @Operador, @Agora)", "Agora", Now, registo)
                        End If
                        If registo.Recolha.HasValue Then
                            ' Rota is kept when the record gives none. Only a Nova pickup becomes
                            ' Atribuida; any other state stays as it is, so reassigning a pickup
                            ' already under way keeps its state.
                            Executar("UPDATE Recolhas SET Estafeta = @Estafeta, Rota = IFNULL(@Rota, Rota), Estado = CASE WHEN Estado = @Nova THEN @Atribuida ELSE Estado END " &
                                     "WHERE ID = @Recolha", "Atribuida", RecolhaEstados.Atribuida, "Nova", RecolhaEstados.Nova, registo)
                            ' Written after the update, so the history line captures the new
                            ' courier and state.
                            Historico(registo.Recolha.Value, registo.Operador, Nothing)
                        End If
                    End Sub)
    End Sub

    Public Sub RegistarRecolhaAlteracaoEstafeta(Recolha As Guid, Estafeta As String, Operador As String)
        ' PorDefeito is left False, so only this pickup changes and the route's default courier is
        ' not touched.
        AtribuirEstafeta(New AtribuirRecolhaEstafeta With {.Recolha = Recolha, .Estafeta = Estafeta, .Operador = Operador})
    End Sub

    Public Sub MarcarComoLida(Recolhas As List(Of Guid))
        ' Marks the pickups by ID without recording an operator; RegistarLeitura does the same by
        ' Numero.
        Executar("UPDATE Recolhas SET Lida = 1, DataLeitura = @Agora WHERE ID IN (@Recolhas)", "Agora", Now, "Recolhas", Recolhas)
    End Sub

    Public Function getEstafetaRecolhas(Estafeta As String) As List(Of Recolha)
        Return ListaRecolhas("Estafeta = @Estafeta AND " & Pendentes, "Estafeta", Estafeta)
    End Function

    Public Sub RegistarRecolhas(Recolhas As List(Of RegistoRecolha))
        ' Each state change and its history line run inside one outer EmTransacao call;
        ' AlterarEstado opens its own EmTransacao inside it.
        EmTransacao(Sub() Recolhas.ForEach(Sub(x) AlterarEstado(x.Recolha, x.Operador, x.Motivo, x.Estado)))
    End Sub

    Public Sub TransferirRecolhas(Transferencias As List(Of RecolhaTransferencia))
        EmTransacao(Sub()
                        For Each umaTransferencia In Transferencias
                            ' IFNULL keeps the current Filial when the transfer gives none. Estado
                            ' is not changed by a transfer.
                            Executar("UPDATE Recolhas SET Estafeta = @Estafeta, Filial = IFNULL(@Filial, Filial) WHERE ID = @Recolha", umaTransferencia)
                            ' Runs after the update, so the history line records the new courier.
                            Historico(umaTransferencia.Recolha, umaTransferencia.Operador, Nothing)
                        Next
                    End Sub)
    End Sub

    Public Sub RegistarLeitura(recolhas As List(Of String))
        ' Works like MarcarComoLida, but selects the pickups by Numero instead of ID.
        Executar("UPDATE Recolhas SET Lida = 1, DataLeitura = @Agora WHERE Numero IN (@Recolhas)", "Agora", Now, "Recolhas", recolhas)
    End Sub

End Class
