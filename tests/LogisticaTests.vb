''' <summary>
''' Drives the logistics business layer through whole workflows, one per test: boxes and packing
''' lists, warehouse positions, dispatch orders, pickups and couriers, vehicles, complaints, scan
''' sessions, the background task queue, waybill exports and sales meetings. The private helpers
''' build records that pass validation for client C1, so each test changes only the field it checks,
''' and Falha returns the message of an expected failure so its text can be inspected. Many
''' assertions use Single or exact counts, so they hold only when each test starts with empty
''' tables. The Rules_ tests check that invalid input is refused and that a refused batch stores
''' nothing.
''' </summary>
Public Class LogisticaTests
    Inherits BaseDados

    ''' <summary>
    ''' Every field is filled so address validation passes; only the city varies, which lets tests
    ''' such as L16 and L29 find a city in the output.
    ''' </summary>
    Private Shared Function Morada(Optional Cidade As String = "Lisboa") As clsMorada
        Return New clsMorada With {.Nome = "N", .Morada1 = "R", .CodigoPostal = "1000", .Cidade = Cidade, .Pais = "PT"}
    End Function

    ''' <summary>
    ''' All fields that bllCaixas.Valida requires are set, so the default box lands in LOC1, PL1 and
    ''' position A1 for client C1, with no client order unless Pedido is given.
    ''' </summary>
    Private Shared Function Caixa(Barcode As String, Optional Localizador As String = "LOC1", Optional PackingList As String = "PL1", Optional Posicao As String = "A1", Optional Pedido As String = Nothing) As clsCaixa
        Return New clsCaixa With {.Cliente = "C1", .Localizador = Localizador, .PackingList = PackingList, .Barcode = Barcode, .PedidoCliente = Pedido,
            .Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = Posicao}}
    End Function

    ''' <summary>
    ''' xUnit's Assert.Throws(Of Exception) matches the exact type, so a derived exception fails the
    ''' test; the message is returned so tests can check its wording.
    ''' </summary>
    Private Shared Function Falha(Acao As Action) As String
        Return Assert.Throws(Of Exception)(Acao).Message
    End Function

    ''' <summary>
    ''' The whole set goes through the list overload of Inserir in one call;
    ''' Rules_BoxesAndDispatchOrders relies on this to show that one invalid box stops the others
    ''' from being stored.
    ''' </summary>
    Private Shared Sub Guardar(ParamArray caixas As clsCaixa())
        bllCaixas.Inserir(caixas.ToList())
    End Sub

    Private Shared Function Loc(Localizador As String, NCaixas As Integer) As List(Of clsLocalizadorNCaixas)
        Return {New clsLocalizadorNCaixas With {.Localizador = Localizador, .NCaixas = NCaixas}}.ToList()
    End Function

    ''' <summary>
    ''' The function name acts as the return variable. Each order asks for 2 boxes from LOC1; Gravar
    ''' False returns an unsaved order, for batch inserts or for changes made before validation.
    ''' </summary>
    Private Shared Function Pedido(Referencia As String, Optional Servico As String = "EXP", Optional Gravar As Boolean = True) As clsPedido_Expedicao
        Pedido = New clsPedido_Expedicao With {.Cliente = New clsUtilizadores With {.Username = "C1"}, .Referencia = Referencia, .Morada = Morada(), .Servico = Servico, .LocalizadorNCaixas = Loc("LOC1", 2)}
        If Gravar Then bllPedidos_Expedicao.Inserir(Pedido)
    End Function

    ''' <summary>
    ''' Dia shifts the requested date, so -1 puts it in the past for the validation test. The pickup
    ''' goes from Porto to Lisboa, with one volume line of weight 5 and 2 volumes.
    ''' </summary>
    Private Shared Function Recolha(Optional Estafeta As String = Nothing, Optional Dia As Integer = 0) As Recolha
        Return New Recolha With {.Tipo = RecolhaTipos.Cliente, .Cliente = "C1", .Filial = "LIS", .Estafeta = Estafeta, .DataRecolhaPedida = Today.AddDays(Dia),
            .MoradaRecolha = Morada("Porto"), .MoradaEntrega = Morada(), .Volumes = {New RecolhaVolume With {.Peso = 5, .Volumes = 2}}.ToList()}
    End Function

    <Fact>
    Public Sub L1_MaintainBoxRecords()
        Guardar(Caixa("B1"), Caixa("B2"))
        ' Lista filters by client here and by client and locator below; Ficha reloads the box by
        ' its Caixa key, so the assertion reads the stored value rather than the edited object.
        Dim b1 = bllCaixas.Lista("C1").Single(Function(c) c.Barcode = "B1")
        b1.Localizador = "LOC9"
        bllCaixas.Alterar(b1)
        Assert.Equal("LOC9", bllCaixas.Ficha(bllCaixas.Lista("C1", "LOC9").Single().Caixa).Localizador)
        ' B1 is deleted by key, then the list overload removes whatever is left (B2), so after the
        ' single-item insert only B4 remains.
        bllCaixas.Eliminar(b1.Caixa)
        bllCaixas.Eliminar(bllCaixas.Lista().Select(Function(c) c.Caixa).ToList())
        bllCaixas.Inserir(Caixa("B4"))
        Assert.Equal("B4", bllCaixas.Lista().Single().Barcode)
    End Sub

    <Fact>
    Public Sub L2_CheckPackingListAndEmailDifferences()
        Guardar(Caixa("B1"), Caixa("B2"), Caixa("B4", "LOC2"))
        ' The declared codes are lower case ("pl1", "loc1") while the stored ones are upper case,
        ' so matching must ignore case. Each result reads declared:count on record: loc1 was
        ' declared with 3 and has 2 (B1, B2), LOC3 was declared with 2 and has none, and LOC2 was
        ' not declared but has B4, so it is appended after the declared lines with 0.
        Dim resultado = bllCaixas.ValidaPackingList("C1", {New PackingListCaixas With {.PackingList = "pl1", .Localizadores = Loc("loc1", 3).Concat(Loc("LOC3", 2)).ToList()}}.ToList())
        Assert.Equal({"loc1:3:2", "LOC3:2:0", "LOC2:0:1"}, resultado.Single().Localizadores.Select(Function(l) $"{l.Localizador}:{l.NCaixas}:{l.Picadas}"))
        ' The email is refused while no user record exists for C1; once the user is inserted with
        ' a validation address and template, exactly one email is sent naming both recipients and
        ' the missing locator LOC3.
        Falha(Sub() bllCaixas.Enviar_Email("C1", resultado, "op@t.pt", "op"))
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C1", .Particular = False, .EmailsValidacaoPackingList = "a@c1.pt", .LogisticaModeloEmailValidacaoPackingList = "M"})
        bllCaixas.Enviar_Email("C1", resultado, "op@t.pt", "op")
        Assert.True({"a@c1.pt", "op@t.pt", "LOC3"}.All(Function(t) EmailsEnviados().Single().Contains(t)))
    End Sub

    <Fact>
    Public Sub L3_FindClientBoxesAndPositions()
        ' Two boxes share LOC1, PL1 and order P1 at positions A1 and A2; B3 sits alone in LOC2,
        ' PL2 and P2.
        Guardar(Caixa("B1", Pedido:="P1"), Caixa("B2", Posicao:="A2", Pedido:="P1"), Caixa("B3", "LOC2", "PL2", "A3", "P2"))
        ' The flagged locator list adds nothing here, because no box has been scanned into a
        ' dispatch order; in L11 it yields LOC1 once B1 has been. getClientePackingLists takes no
        ' client argument.
        Assert.Equal({"LOC1", "LOC2", "P1", "P2", "PL1", "PL2"}, bllCaixas.getClienteLocalizadores("C1").Concat(bllCaixas.getClienteLocalizadores("C1", True)).Concat(bllCaixas.getClientePedidos("C1")).Concat(bllCaixas.getClientePackingLists()))
        ' The counts are LOC1 with 2 boxes (B1, B2) and LOC2 with 1 (B3); P1 likewise has 2.
        Assert.Equal({2, 1}, bllCaixas.getClientesLocalizadorCaixas("C1").Select(Function(l) l.NCaixas))
        Assert.Equal(2, bllCaixas.PedidoClienteCaixas("C1", "P1").Single().NCaixas)
        ' Both calls give A1 and A2: the first asks for LOC1's positions, the second asks through
        ' B2 for the positions of its locator, which is also LOC1.
        Assert.Equal({"A1", "A2", "A1", "A2"}, bllCaixas.LocalizadorPosicoes("C1", "LOC1").Concat(bllCaixas.CaixaLocalizadorPosicoes("B2")).Select(Function(p) p.Posicao_Logistica))
    End Sub

    <Fact>
    Public Sub L4_PrintBoxAndPackingListLabels()
        ' CriarPackingListCaixas returns a new packing list code; the later calls must use that
        ' code.
        Dim pl = bllCaixas.CriarPackingListCaixas("C1")
        bllCaixas.InserirEntradaCaixas(New EntradaCaixas With {.PackingList = pl, .Caixas = {New EntradaCaixa With {.Localizador = "LOC7", .NCaixas = 2}}.ToList()})
        bllCaixas.Etiquetas({Caixa("B1")}.ToList())
        bllCaixas.EtiquetasEntradaCaixas(pl)
        ' The declared locator LOC7 must appear in the text taken from the packing list label PDF.
        Assert.Contains("LOC7", Texto(bllCaixas.EtiquetasLogisticaPackingListPDF(pl)))
    End Sub

    <Fact>
    Public Sub L5_ScanBoxInWarehouse()
        Dim pl = bllCaixas.CriarPackingListCaixas("C1")
        bllCaixas.InserirCaixaBarcode(pl, "A1", "B1")
        bllCaixas.InserirCaixaBarcode(pl, "A1", "B2")
        bllCaixas.RegistarPosicaoLogistica("B2", "A2")
        bllCaixas.PicarCaixa("B1")
        bllCaixas.FinalizarPackingList(pl, "B2")
        Dim lst = bllCaixas.Lista("C1")
        Assert.Equal("A2 True True", $"{lst.Single(Function(c) c.Barcode = "B2").Posicao_Logistica.Posicao_Logistica} {lst.Single(Function(c) c.Barcode = "B1").DataPicagem.HasValue} {EntradasCaixa.getClientePackingListsEntradaCaixas("C1").Single().Fechada}")
        ' A packing list code that was never created is refused.
        Falha(Sub() bllCaixas.InserirCaixaBarcode("PL-X", "A1", "B3"))
    End Sub

    <Fact>
    Public Sub L6_RegisterGoodsInOfBoxes()
        Dim pl = bllCaixas.CriarPackingListCaixas("C1")
        Sql("INSERT INTO LogisticaModelos (Modelo, Tipo, Nome) VALUES (1, 1, 'Entrada')")
        Dim entrada As New EntradaCaixas With {.PackingList = pl, .Caixas = {New EntradaCaixa With {.Localizador = "LOC1", .NCaixas = 3}, New EntradaCaixa With {.Localizador = "LOC2", .NCaixas = 1}}.ToList()}
        ' A valid entry returns no messages; an entry holding one blank line returns two.
        Assert.Equal({0, 2}, {bllCaixas.InserirEntradaCaixas(entrada).Count, bllCaixas.InserirEntradaCaixas(New EntradaCaixas With {.PackingList = pl, .Caixas = {New EntradaCaixa}.ToList()}).Count})
        ' The packing list total is 4, from 3 boxes for LOC1 plus 1 for LOC2, spread over 2 entry
        ' lines.
        Assert.Equal($"{pl} 4 2 Entrada", $"{bllCaixas.getClientePackingListEntradaCaixas("C1").Single()} {EntradasCaixa.getClientePackingListsEntradaCaixas("C1").Single().NCaixas} {EntradasCaixa.getClienteCaixasEntradaCaixas(pl).Count} {ModelosLogisticas.getModelosEntradaCaixas(TiposModelosLogistica.EntradaCaixas).Single().Nome}")
        ' A locator code is scanned as the barcode, and the report counts it as one received box
        ' of LOC1 against 3 documented.
        bllCaixas.InserirCaixaBarcode(pl, "A1", "LOC1")
        Dim linha = bllCaixas.getEntradaStocksReport(pl).Rows(0)
        Assert.Equal("LOC1 3 1", $"{linha("Localizador")} {linha("Documentadas")} {linha("Recebidas")}")
        ' After finalising, the same entry returns one message; reopening the list makes it
        ' accepted again.
        bllCaixas.FinalizarPackingList(pl, "LOC1")
        Assert.Single(bllCaixas.InserirEntradaCaixas(entrada))
        EntradasCaixa.AbrirPackingList(pl)
        Assert.Empty(bllCaixas.InserirEntradaCaixas(entrada))
    End Sub

    <Fact>
    Public Sub L7_SyncPackingListsWithClient()
        Guardar(Caixa("B1"), Caixa("B2"), Caixa("B3", "LOC2", "PL2"))
        ' Each packing list is closed with the barcode of one of its boxes; PL1 holds B1 and B2,
        ' PL2 holds B3.
        bllCaixas.FinalizarPackingList("PL1", "B2")
        bllCaixas.FinalizarPackingList("PL2", "B3")
        bllCaixas.saveBarcodePedidoCliente("C1", {New BarCodePedidoCliente With {.Barcode = "B1", .PedidoCliente = "P9"}}.ToList())
        ' Setting B1's client order to P9 makes P9 the only client order, and the unsent PL1 still
        ' lists both of its barcodes.
        Assert.Equal({"P9", "B1", "B2"}, bllCaixas.getClientePedidos("C1").Concat(bllCaixas.getPackingListNotSend("C1").Single(Function(p) p.PackingList = "PL1").Barcodes))
        ' Once PL1 is marked as sent, only PL2 is left unsent.
        bllCaixas.setPackingListsSendData("C1", {"PL1"}.ToList())
        Assert.Equal("PL2", bllCaixas.getPackingListNotSend("C1").Single().PackingList)
    End Sub

    <Fact>
    Public Sub L8_MaintainWarehousePositions()
        bllPosicoes_Logisticas.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "A1"})
        bllPosicoes_Logisticas.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "B1"})
        ' Alterar replaces the record under key A1, so the description is read back through Ficha.
        bllPosicoes_Logisticas.Alterar(New clsPosicao_Logistica With {.Posicao_Logistica = "A1", .Descricao = "Cais"})
        Assert.Equal("Cais", bllPosicoes_Logisticas.Ficha("A1").Descricao)
        bllPosicoes_Logisticas.Eliminar("B1")
        Assert.Equal("A1", bllPosicoes_Logisticas.Lista().Single().Posicao_Logistica)
    End Sub

    <Fact>
    Public Sub L9_CreateEditDeleteDispatchOrder()
        ' NextCode is read before the insert, and the new order must be numbered one above it; if
        ' it returned 7, the order would be 8.
        Dim codigo = bllPedidos_Expedicao.NextCode(), a = Pedido("R1")
        Assert.Equal(codigo + 1, bllPedidos_Expedicao.Lista().Single().Numero)
        a.Referencia = "R1B"
        ' The nested address is changed on the same object, and Alterar must store it along with
        ' the reference.
        a.Morada.Cidade = "Faro"
        bllPedidos_Expedicao.Alterar(a)
        Dim ficha = bllPedidos_Expedicao.Ficha(a.Pedido_Expedicao)
        Assert.Equal("R1B Faro", $"{ficha.Referencia} {ficha.Morada.Cidade}")
        bllPedidos_Expedicao.Eliminar(a.Pedido_Expedicao)
        ' Orders built with Gravar False are stored through the list overload, and the listing
        ' returns them in insert order.
        bllPedidos_Expedicao.Inserir({Pedido("R3", Gravar:=False), Pedido("R4", Gravar:=False)}.ToList())
        Assert.Equal({"R3", "R4"}, bllPedidos_Expedicao.Lista().Select(Function(p) p.Referencia))
    End Sub

    <Fact>
    Public Sub L10_FindAndListDispatchOrders()
        Pedido("R1")
        Pedido("R2", "UPS")
        ' Both orders are Novo and dated today. The first call filters by state, date and client,
        ' the second counts orders not yet dispatched, and the third uses a date range with an
        ' empty client, which still matches both.
        Assert.Equal({2, 2, 2}, {bllPedidos_Expedicao.Lista(enumPedidoExpedicaoEstado.Novo, Today, "C1").Count, bllPedidos_Expedicao.NumeroPedidosSemExpedicao(),
            bllPedidos_Expedicao.Lista(enumPedidoExpedicaoEstado.Novo, Today.AddDays(-1), Today, "").Count})
        ' getPedidoExpedicaoReferencia resolves a client reference to the key Ficha needs;
        ' filtering the history by the service list {"UPS"} leaves only R2.
        Assert.Equal({"R2", "R2"}, {bllPedidos_Expedicao.Ficha(bllPedidos_Expedicao.getPedidoExpedicaoReferencia("C1", "R2")).Referencia, bllPedidos_Expedicao.Historico("C1", Today, Today, "", {"UPS"}.ToList()).Single().Referencia})
    End Sub

    <Fact>
    Public Sub L11_ScanBoxesIntoDispatchOrder()
        Guardar(Caixa("B1"))
        Dim id = Pedido("R1").Pedido_Expedicao
        ' The box is added with waybill CP1; adding the same box a second time fails.
        bllPedidos_Expedicao.RegistarCaixa(id, "B1", "CP1")
        Falha(Sub() bllPedidos_Expedicao.RegistarCaixa(id, "B1", "CP1"))
        Dim ficha = bllPedidos_Expedicao.Ficha(id)
        ' One scanned box moves the order to EmPreparacao, with 1 picked against the 2 asked for
        ' on the LOC1 line.
        Assert.Equal("EmPreparacao 1 LOC1", $"{ficha.Estado} {ficha.LocalizadorNCaixas.Single().Picadas} {bllCaixas.getClienteLocalizadores("C1", True).Single()}")
        ' Finalising with 1 of 2 boxes scanned still sets the order to Expedido.
        bllPedidos_Expedicao.Finalizar(id, "op")
        Assert.Equal(enumPedidoExpedicaoEstado.Expedido, bllPedidos_Expedicao.Ficha(id).Estado)
    End Sub

    <Fact>
    Public Sub L12_PrintDispatchOrderReport()
        Guardar(Caixa("B1"))
        Dim id = Pedido("R1").Pedido_Expedicao
        bllPedidos_Expedicao.RegistarCaixa(id, "B1", "CP1")
        Dim relatorio = Texto(bllPedidos_Expedicao.ReportPDF(id))
        ' The report text must hold the reference, locator, waybill and delivery city.
        Assert.True({"R1", "LOC1", "CP1", "Lisboa"}.All(Function(t) relatorio.Contains(t)))
    End Sub

    <Fact>
    Public Sub L13_ExchangeDispatchOrdersWithClient()
        Guardar(Caixa("B1"))
        Dim automatico As New PedidoExpedicaoAutomatico With {.Cliente = "C1", .Referencia = "R1", .Morada = Morada(), .LocalizadorNCaixas = Loc("LOC1", 1)}
        Dim retorno = bllPedidos_Expedicao.InserirPedidoExpedicaoAutomatico(automatico)
        automatico.LocalizadorNCaixas(0).NCaixas = 5
        ' Resubmitting reference R1 with 5 boxes asked from LOC1, which holds only B1, comes back
        ' with two errors and Numero 0, meaning no order was created.
        Dim recusado = bllPedidos_Expedicao.InserirPedidoExpedicaoAutomatico(automatico)
        Assert.Equal("2 0", $"{recusado.Erros.Count} {recusado.Numero}")
        ' This Ficha overload takes the order number returned by the automatic insert.
        Dim id = bllPedidos_Expedicao.Ficha(retorno.Numero).Pedido_Expedicao
        bllPedidos_Expedicao.RegistarCaixa(id, "B1", "CP1")
        bllPedidos_Expedicao.Finalizar(id, "op")
        Dim enviar = bllPedidos_Expedicao.getPedidosExpedicaoNotSend("C1").Single()
        Assert.Equal("CP1 B1", $"{enviar.Carta_Porte} {enviar.Caixas.Single()}")
        bllPedidos_Expedicao.setPedidosExpedicaoSendData("C1", {id}.ToList())
        Dim estados = bllPedidos_Expedicao.getEstadosNotSend("C1")
        ' One unsent state record exists per state the order has been in, listed in order:
        ' created, box scanned, finalised.
        Assert.Equal("Novo EmPreparacao Expedido", String.Join(" ", estados.Select(Function(e) e.Estado)))
        bllPedidos_Expedicao.setEstadosSendData(estados)
        ' Marking the order and its states as sent empties both lists.
        Assert.Equal({0, 0}, {bllPedidos_Expedicao.getPedidosExpedicaoNotSend("C1").Count, bllPedidos_Expedicao.getEstadosNotSend("C1").Count})
    End Sub

    <Fact>
    Public Sub L14_BookOrEditPickup()
        Dim r = Recolha(), re = Recolha()
        Recolhas.Inserir(r)
        Recolhas.InserirRE(re)
        Recolhas.InserirEnvialia(Recolha())
        ' Inserir and InserirRE number from separate sequences with different prefixes, and a new
        ' pickup starts as Nova.
        Assert.Equal("R000001 Nova RE000001", $"{r.Numero} {r.Estado} {re.Numero}")
        r.Observacoes = "Portão"
        Recolhas.Alterar(r)
        ' Three pickups were stored, yet only two count as pending.
        Assert.Equal("Portão 2", $"{Recolhas.Ficha(r.ID).Observacoes} {Recolhas.NumeroRecolhasPendentes()}")
    End Sub

    <Fact>
    Public Sub L15_FindAndListPickups()
        Dim hoje = Recolha(), amanha = Recolha(Dia:=1)
        Recolhas.Inserir(hoje)
        Recolhas.Inserir(amanha)
        Assert.Equal({2, 2, 2}, {Recolhas.Lista("LIS", RecolhaTipos.Cliente).Count, Recolhas.Lista("LIS", RecolhaTipos.Cliente, "", Today, Today.AddDays(1)).Count, Recolhas.NumeroRecolhasPendentes()})
        ' This Ficha overload finds a pickup by its number rather than its ID.
        Assert.Equal({amanha.ID, hoje.ID}, {Recolhas.Ficha(amanha.Numero).ID, Recolhas.Lista("LIS", RecolhaTipos.Cliente, Today).Single().ID})
        Sql("INSERT INTO RecolhasTiposVolume (Tipo) VALUES ('CX')")
        Assert.Equal("CX", Recolhas.getTiposVolume().Single().Tipo)
    End Sub

    <Fact>
    Public Sub L16_ExchangePickupsWithPartners()
        Dim externa As New Recolha With {.RecolhaExt = "EXT1", .ServicoMarcado = "EXP"}
        ' An external pickup is refused until NCaixasMarcadas is set.
        Falha(Sub() Recolhas.RegistarRecolha(externa))
        externa.NCaixasMarcadas = 2
        Recolhas.RegistarRecolha(externa)
        ' A pickup created from a waybill takes its waybill code, its pickup city from
        ' CidadeRemetente and its box count from Total_Pacotes.
        Recolhas.RegistarRecolhaExterna(New clsCartas_Porte With {.CartaPorte = "A1", .Cliente = "C1", .Data = Today, .Total_Pacotes = 3, .CidadeRemetente = "Porto"})
        Dim daCarta = Recolhas.Lista("C1", Today, Today).Single()
        Assert.Equal("EXT1 A1 Porto 3", $"{Recolhas.Ficha(externa.Numero).RecolhaExt} {daCarta.Carta_Porte} {daCarta.MoradaRecolha.Cidade} {daCarta.NCaixasMarcadas}")
        ' A2 differs from A1 by a NULL ID and Recolha_Exportada 1, and it is left out of the
        ' export list.
        Sql($"INSERT INTO Cartas_Porte (ID, Serie, Carta_Porte, CartaPorte, CartaPorteRecolha, Recolha_Exportada) VALUES ('{Guid.NewGuid()}', 'A', 1, 'A1', 1, 0), (NULL, 'A', 2, 'A2', 1, 1)")
        Assert.Equal("A1", Recolhas.getRecolhasTransportaPorExportar().Single().CartaPorte)
    End Sub

    <Fact>
    Public Sub RegistarRecolha_StoresAnUnsetStateAsNew()
        Dim externa As New Recolha With {.RecolhaExt = "EXT1", .ServicoMarcado = "EXP", .NCaixasMarcadas = 2}
        Recolhas.RegistarRecolha(externa)
        ' A pickup registered without a state is stored as Nova and counts as one pending pickup.
        Assert.Equal((RecolhaEstados.Nova, 1), (Recolhas.Ficha(externa.Numero).Estado, Recolhas.NumeroRecolhasPendentes()))
    End Sub

    <Fact>
    Public Sub L17_ChangePickupState()
        Dim r = Recolha()
        Recolhas.Inserir(r)
        Recolhas.AlterarEstado(r.ID, "op", "Ausente", RecolhaEstados.NaoRecolhida)
        Assert.Equal(RecolhaEstados.NaoRecolhida, Recolhas.Ficha(r.ID).Estado)
    End Sub

    <Fact>
    Public Sub L18_AssignOrTransferCourier()
        ' ficha reloads the pickup on every call, so each assertion sees the stored state.
        Dim r = Recolha(), daRota = Recolha(), ficha = Function() Recolhas.Ficha(r.ID)
        Recolhas.Inserir(r)
        ' The first request names a pickup but no courier; the second makes E2 the default courier
        ' but gives neither a route nor a pickup, and both fail.
        Dim semEstafeta As New AtribuirRecolhaEstafeta With {.Recolha = r.ID, .Operador = "op"}, semRota As New AtribuirRecolhaEstafeta With {.Estafeta = "E2", .PorDefeito = True, .Operador = "op"}
        Falha(Sub() Recolhas.AtribuirEstafeta(semEstafeta))
        Falha(Sub() Recolhas.AtribuirEstafeta(semRota))
        semEstafeta.Estafeta = "E1"
        Recolhas.AtribuirEstafeta(semEstafeta)
        ' Assigning a courier moves the pickup to Atribuida.
        Assert.Equal("E1 Atribuida", $"{ficha().Estafeta} {ficha().Estado}")
        semRota.Rota = "RT1"
        ' Once E2 is the default for route RT1, a pickup on that route inserted later gets E2, so
        ' this call must come before daRota is inserted.
        Recolhas.AtribuirEstafeta(semRota)
        daRota.Rota = "RT1"
        Recolhas.Inserir(daRota)
        Recolhas.RegistarRecolhaAlteracaoEstafeta(r.ID, "E3", "op")
        Assert.Equal("E3", ficha().Estafeta)
        ' A transfer changes both the courier and the branch of the pickup.
        Recolhas.TransferirRecolhas({New RecolhaTransferencia With {.Recolha = r.ID, .Estafeta = "E4", .Filial = "POR"}}.ToList())
        Assert.Equal("E4 POR E2", $"{ficha().Estafeta} {ficha().Filial} {Recolhas.Ficha(daRota.ID).Estafeta}")
    End Sub

    <Fact>
    Public Sub L19_RunCourierPickupRound()
        Dim a = Recolha("E1"), b = Recolha("E1"), c = Recolha("E2"), d = Recolha("E2")
        For Each r In {a, b, c, d}
            Recolhas.Inserir(r)
        Next
        Assert.False(Recolhas.Ficha(a.ID).Lida)
        ' The guide for E1 covers that courier's pickups for today, so b's number must appear in
        ' its text.
        Assert.Contains(b.Numero, Texto(Recolhas.GerarGuiaEstafetaRecolhas("E1", Today, "João")))
        Recolhas.MarcarComoLida({c.ID}.ToList())
        Recolhas.RegistarLeitura({d.Numero}.ToList())
        ' c is marked by ID and d by number; a was marked by neither, so the assertion relies on
        ' the guide generation or this operator listing to have set its Lida flag.
        Assert.True(Recolhas.Lista({a.Numero, c.Numero, d.Numero}.ToList(), "op").All(Function(r) r.Lida))
        Recolhas.RegistarRecolhas({New RegistoRecolha With {.Recolha = a.ID, .Estado = RecolhaEstados.Recolhida}}.ToList())
        ' Once a is recorded as Recolhida, b is the only pickup left for E1.
        Assert.Equal(b.ID, Recolhas.getEstafetaRecolhas("E1").Single().ID)
    End Sub

    <Fact>
    Public Sub L20_MaintainVehicles()
        Sql("INSERT INTO ViaturasTiposManutencao (Tipo) VALUES ('Pneus')")
        Dim v2 As New Viatura With {.Matricula = "V2", .Filial = "POR", .Operacional = True}
        Viaturas.Gravar(New Viatura With {.Matricula = "V1", .Operacional = True})
        Viaturas.Gravar(v2)
        v2.Operacional = False
        ' Saving with an existing registration updates that vehicle.
        Viaturas.Gravar(v2)
        ' Lista() returns only V1, which is operational and has no branch, while Lista("POR")
        ' returns V2 even though it is no longer operational.
        Assert.Equal("False V1 V2", $"{Viaturas.Ficha("V2").Operacional} {Viaturas.Lista().Single().Matricula} {Viaturas.Lista("POR").Single().Matricula}")
        Viaturas.Eliminar("V1")
        ' After V1 is deleted, Lista(False) returns V2.
        Assert.Equal("V2 Pneus", $"{Viaturas.Lista(False).Single().Matricula} {Viaturas.getTiposManutencao().Single()}")
    End Sub

    Private Shared Function Abastecimento(Optional Estafeta As String = "E1", Optional Viatura As String = "V1") As Abastecimento
        ' A valid refuelling; station 1 must exist in PostosAbastecimento before it is stored, as
        ' L21 shows.
        Return New Abastecimento With {.Viatura = Viatura, .Operador = Estafeta, .KMs = 1000, .Valor = 50, .Litros = 30, .Posto = 1}
    End Function

    <Fact>
    Public Sub L21_RecordRefuelling()
        ' The station row is inserted first so the three refuellings reference an existing
        ' station.
        Sql("INSERT INTO PostosAbastecimento (Posto) VALUES (1)")
        Viaturas.RegistarAbastecimento(Abastecimento())
        Viaturas.RegistarAbastecimentos({Abastecimento("E2"), Abastecimento(Viatura:="V2")}.ToList())
        ' V1 was filled by E1 and E2, and E1 filled both V1 and V2, which gives 2.
        Assert.Equal("E1 E2 2 1", $"{String.Join(" ", Viaturas.ListaAbastecimentosViatura("V1", Today, Today).Select(Function(x) x.Operador))} {Viaturas.ListaAbastecimentosViaturasEstafeta("E1", Today, Today).Count} {Viaturas.ListaPostosAbastecimento().Count}")
    End Sub

    <Fact>
    Public Sub L22_RecordVehicleUse()
        Viaturas.RegistarUsoViaturas({New RegistoUsoViatura With {.Viatura = "V1", .Operador = "E1", .KMs = 120}, New RegistoUsoViatura With {.Viatura = "V2", .Operador = "E1", .KMs = 80}}.ToList())
        ' The first use record holds 120 km for V1, and E1 has two records across both vehicles.
        Assert.Equal({120, 2}, {Viaturas.ListaRegistarUsoViatura("V1", Today, Today).Single().KMs, Viaturas.ListaUsoViaturasEstafeta("E1", Today, Today).Count})
    End Sub

    Private Shared Function Reclamacao(Carta_Porte As String, Optional Tipo As String = Nothing) As Reclamacao
        ' The complaint is stored at once and returned with its generated keys; TipoId is a
        ' string.
        Reclamacao = New Reclamacao With {.Carta_Porte = Carta_Porte, .TipoId = Tipo}
        Reclamacoes.Inserir(Reclamacao)
    End Function

    <Fact>
    Public Sub L23_RecordOrEditComplaint()
        Dim a = Reclamacao("A1"), b As New Reclamacao With {.Carta_Porte = "A2"}
        ' Gravar stores b the first time and updates it the second, so b appears once.
        Reclamacoes.Gravar(b)
        b.Descricao = "Dano"
        Reclamacoes.Gravar(b)
        a.Carta_Porte = "A9"
        Reclamacoes.Alterar(a)
        Dim abertas = Reclamacoes.ListaAbertas().Rows.Cast(Of DataRow)()
        ' a has no description, and a DBNull in interpolation becomes an empty string, which gives
        ' "A9 " with a trailing space.
        Assert.Equal({"A9 ", "A2 Dano"}, abertas.Select(Function(r) $"{r("Carta_Porte")} {r("Descricao")}"))
    End Sub

    <Fact>
    Public Sub L24_CloseOrReopenComplaint()
        Dim r = Reclamacao("A1")
        ' A complaint cannot be closed without closing notes.
        Falha(Sub() Reclamacoes.Fechar(r))
        r.ObservacoesFecho = "Ok"
        Reclamacoes.Fechar(r)
        Assert.True(CBool(Reclamacoes.ListaHistorico(Today, Today).Rows(0)("Fechada")))
        ' Reopening returns the complaint to the open list.
        Reclamacoes.Reabrir(r)
        Assert.Equal(1, Reclamacoes.ListaAbertas().Rows.Count)
    End Sub

    <Fact>
    Public Sub L25_AttachFilesToComplaint()
        ' A fresh temporary folder is configured as the attachment folder and deleted at the end.
        Dim pasta = IO.Directory.CreateTempSubdirectory().FullName
        bllConfiguracao.Inserir(New clsParametros With {.PastaAnexos = pasta})
        Dim r = Reclamacao("A1")
        Dim anexo As New ReclamacaoAnexo With {.Reclamacao = r.ID, .Numero = r.Numero, .Caminho = Ficheiro & ".x", .Operador = "op"}
        ' A path with ".x" appended to the base class file is refused.
        Falha(Sub() Reclamacoes.InserirAnexo(anexo))
        anexo.Caminho = Ficheiro
        Reclamacoes.InserirAnexo(anexo)
        ' After the insert, Nome is the original file name and Caminho points to a copy inside a
        ' subfolder named 1; the open list counts one attachment.
        Assert.Equal({IO.Path.GetFileName(Ficheiro), IO.Path.Combine(pasta, "1"), "True 1"}, {anexo.Nome, IO.Path.GetDirectoryName(anexo.Caminho), $"{IO.File.Exists(anexo.Caminho)} {Reclamacoes.ListaAbertas().Rows(0)("Anexos")}"})
        ' Deleting the attachment also removes the copied file.
        Reclamacoes.EliminarAnexo(anexo)
        Assert.False(IO.File.Exists(anexo.Caminho))
        IO.Directory.Delete(pasta, True)
    End Sub

    <Fact>
    Public Sub L26_ListComplaintsAndTypes()
        Sql("INSERT INTO TiposReclamacao (Tipo, Descricao) VALUES (1, 'Atraso'), (2, 'Dano')")
        Assert.Equal("2 Dano", $"{Reclamacoes.getTiposReclamacao().Count} {Reclamacoes.getTipoReclamacao(2).Descricao}")
        Reclamacao("A1", "2")
        Reclamacao("A2", "1")
        ' Each complaint shows its type description, in insert order.
        Assert.Equal({"Dano", "Atraso"}, Reclamacoes.ListaHistorico(Today, Today).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("TipoDescricao"))))
    End Sub

    Private Shared Function Sessao(Empresa As String) As SessaoPicagem
        ' Opens and stores a scan session for a company at branch LIS and returns it with its key.
        Sessao = New SessaoPicagem With {.Empresa = Empresa, .Filial = "LIS"}
        SessoesPicagem.Inserir(Sessao)
    End Function

    Private Shared Function Leitura(Sessao As String, CartaPorte As String, BarCode As String) As Picagem
        Return New Picagem With {.Sessao = Sessao, .CartaPorte = CartaPorte, .BarCode = BarCode}
    End Function

    <Fact>
    Public Sub L27_OpenFindCloseScanSession()
        Dim a = Sessao("CTTEX"), b = Sessao("CTTEX")
        ' Both sessions were opened today, so asking from yesterday's date finds none.
        Assert.Equal({2, 0}, {SessoesPicagem.Lista("CTTEX", "LIS").Count, SessoesPicagem.Lista("CTTEX", Today.AddDays(-1), "LIS").Count})
        SessoesPicagem.Fechar(a.Sessao)
        Assert.True(SessoesPicagem.Ficha(a.Sessao).Fechada And Not SessoesPicagem.Ficha(b.Sessao).Fechada)
    End Sub

    <Fact>
    Public Sub L28_RecordScans()
        Dim aberta = Sessao("TRANS").Sessao, fechada = Sessao("TRANS").Sessao
        SessoesPicagem.Fechar(fechada)
        SessoesPicagem.InserirLeitura(Leitura(aberta, "A1", "A1-1"))
        ' Two of the three readings are returned as errors: A1-1 repeats an earlier reading and
        ' A3-1 belongs to a closed session; A2-1 is accepted.
        Dim erros = SessoesPicagem.InserirLeituras({Leitura(aberta, "A1", "A1-1"), Leitura(aberta, "A2", "A2-1"), Leitura(fechada, Nothing, "A3-1")}.ToList())
        Assert.Equal({"A1-1", "A3-1"}, erros.Select(Function(e) e.BarCode))
        ' InserirCaixa and InserirErro are instance methods, so an object is created for them.
        Dim umaSessao As New SessoesPicagem()
        umaSessao.InserirCaixa(New SessaoPicagemCaixa With {.Sessao = aberta, .CartaPorte = "A1", .Barcode = "CX1"})
        umaSessao.InserirErro(New SessaoPicagemErro With {.Sessao = aberta, .Barcode = "ZZ"})
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM SessoesPicagemErros"))
        ' Deleting waybill A1 from the session removes its readings, leaving A2-1.
        SessoesPicagem.EliminarCartaPorte(aberta, "A1", "op")
        Assert.Equal("A2-1", SessoesPicagem.Ficha(aberta).Leituras.Single().BarCode)
    End Sub

    <Fact>
    Public Sub L29_PrintScanSessionSheet()
        Dim ctt = Sessao("cttex").Sessao, outra = Sessao("TRANS").Sessao
        SessoesPicagem.InserirLeitura(Leitura(outra, "A1", "A1-1"))
        Dim filial As New Filial With {.Morada = Morada(), .Centro = Morada("Braga")}
        ' The session with no scans prints more than one sheet, and the second sheet shows the
        ' branch's Centro city.
        Dim folhas = SessoesPicagem.Imprimir(SessoesPicagem.Ficha(ctt), filial)
        Assert.Contains("Braga", Texto(folhas(1)))
        ' The session holding a scan prints exactly one sheet, which shows that barcode.
        Assert.Contains("A1-1", Texto(SessoesPicagem.Imprimir(SessoesPicagem.Ficha(outra), filial).Single()))
    End Sub

    <Fact>
    Public Sub L30_RunBackgroundTaskQueue()
        Sql("INSERT INTO TransTalkTipos (Tipo) VALUES ('Email')")
        ' devida was due a minute ago; the Fatura task is not due until tomorrow, so only devida
        ' is pending, and the empty search object applies no filter.
        Dim devida As New Classes.Task With {.Tipo = "Email", .DataAgendada = Now.AddMinutes(-1)}, todas As New PesquisaTransTalkPendentes
        TransTasks.Gravar(devida)
        TransTasks.Gravar(New Classes.Task With {.Tipo = "Fatura", .DataAgendada = Now.AddDays(1)})
        Assert.Equal($"1 2 {devida.ID}", $"{TransTasks.Tipos().Count} {TransTasks.Lista().Count} {TransTasks.ListaPendentes(todas).Single().ID}")
        ' Once execution has started the task is no longer pending; recording the result puts it
        ' in the history.
        TransTasks.RegistarInicioExecucao(devida.ID)
        Assert.Empty(TransTasks.ListaPendentes(todas))
        devida.Resultado = "Enviado"
        TransTasks.RegistarExecucao(devida)
        Assert.Equal("Enviado", TransTasks.Historico(todas).Single().Resultado)
        ' Reset makes it pending again; once it is archived, the task created from the active
        ' schedule is the only pending one.
        TransTasks.Reset(devida.ID, "op")
        Assert.Single(TransTasks.ListaPendentes(todas))
        TransTasks.Arquivar(devida.ID, "op")
        TransTasks.GravarTransTalkSchedule(New TalkSchedule With {.Tipo = "Relatorio", .Ativo = True})
        TransTasks.AgendarTasks()
        Assert.Equal("Relatorio", TransTasks.ListaPendentes(todas).Single().Tipo)
    End Sub

    <Fact>
    Public Sub L31_CloseBillingRun()
        ' Closing the billing run queues a pending task carrying the operator's name.
        TransTasks.FinalizarFaturacao("op")
        Dim tarefa = TransTasks.ListaPendentes(New PesquisaTransTalkPendentes).Single()
        Assert.Equal("FinalizarFaturacao op", $"{tarefa.Tipo} {tarefa.Operador}")
    End Sub

    <Fact>
    Public Sub L32_SendSms()
        TransTasks.EnviarSms("912345678", "Ok")
        ' The SMS is written as a row in SmsEnviar.
        Assert.Equal("Ok", CStr(Sql("SELECT Mensagem FROM SmsEnviar WHERE Telefone = '912345678'")))
    End Sub

    <Fact>
    Public Sub L33_MaintainAndRunTransTalkSchedules()
        Dim agenda As New TalkSchedule With {.Tipo = "Email", .Descricao = "Diário"}
        TransTasks.GravarTransTalkSchedule(agenda)
        ' The copy keeps the description Diário, while the original is renamed Semanal.
        TransTasks.DuplicarTransTalkSchedule(agenda.ID, "op")
        agenda.Descricao = "Semanal"
        TransTasks.GravarTransTalkSchedule(agenda)
        Assert.Equal({"Diário", "Semanal"}, TransTasks.ListaTalksSchedule("Email").Select(Function(s) s.Descricao))
        TransTasks.EliminarTransTalkSchedule(agenda.ID, "op")
        Dim copia = TransTasks.ListaTalksSchedule("Email").Single()
        ' Running the copy queues a task whose Schedule points back to it.
        TransTasks.ExecutarTransTalkSchedule(copia.ID, "op")
        Assert.Equal(copia.ID, TransTasks.ListaPendentes(New PesquisaTransTalkPendentes).Single().Schedule.Value)
    End Sub

    Private Shared Function Exportacao(ParamArray cartas As String()) As PedidoExportacao
        Return New PedidoExportacao With {.Modelo = 1, .Empresa = "UPS", .Operador = "op", .CartasPorte = cartas.ToList()}
    End Function

    <Fact>
    Public Sub L34_RequestExportOfWaybills()
        ' Inserir keeps A1 and A2 in one request, while InserirPedidos makes one request per
        ' waybill.
        PedidosExportacao.Inserir(Exportacao("A1", "A2"))
        PedidosExportacao.InserirPedidos(Exportacao("A3", "A4"))
        Assert.Equal({"A1 A2", "A3", "A4"}, PedidosExportacao.getPedidosExportacaoPorExportar().Select(Function(p) String.Join(" ", p.CartasPorte)))
    End Sub

    <Fact>
    Public Sub L35_RunExportRequestsAndHistory()
        Dim a = Exportacao("A1"), b = Exportacao("A2", "A3")
        PedidosExportacao.Inserir(a)
        PedidosExportacao.Inserir(b)
        a.Erros = "Erro"
        PedidosExportacao.registarPedidosExportacaoErros(a)
        ' With the flag set, only the request with recorded errors is listed.
        Assert.Equal(a.Pedido, PedidosExportacao.getPedidosExportacaoPorExportar(True).Single().Pedido)
        PedidosExportacao.RegistarEnvio(a.Pedido)
        ' a is marked sent; Separar splits b into one request per waybill.
        PedidosExportacao.Separar(b.Pedido)
        Assert.Equal({"A2", "A3"}, PedidosExportacao.getPedidosExportacaoPorExportar().Select(Function(p) p.CartasPorte.Single()))
        PedidosExportacao.ExportacaoAutomatica("UPS")
        ' After the automatic run nothing is left to export, and today's history holds 3 requests:
        ' a plus the two split from b.
        Assert.Equal({0, 3}, {PedidosExportacao.getPedidosExportacaoPorExportar().Count, PedidosExportacao.getPedidosExportacaoHistorico(Today).Count})
    End Sub

    Private Shared Function Reuniao(Comercial As Guid, Dia As Date) As Reuniao
        ' Each meeting gets a new entity key.
        Return New Reuniao With {.Entidade = Guid.NewGuid(), .Comercial = Comercial, .Data = Dia}
    End Function

    <Fact>
    Public Sub L36_RecordSalesMeeting()
        Dim r = Reuniao(Guid.NewGuid(), Today)
        Reunioes.Gravar(r)
        r.Observacoes = "Ok"
        Reunioes.Gravar(r)
        Assert.Equal("Ok", Reunioes.Ficha(r.ID).Observacoes)
        Reunioes.Eliminar(r.ID)
        ' After deletion Ficha returns Nothing rather than failing.
        Assert.Null(Reunioes.Ficha(r.ID))
    End Sub

    <Fact>
    Public Sub L37_LookUpMeetingTypesAndEntities()
        Sql("INSERT INTO ReunioesTipos (Tipo) VALUES ('Visita'); INSERT INTO ReunioesMetodos (Metodo) VALUES ('Telefone')")
        Assert.Equal({"Visita", "Telefone"}, Reunioes.TiposReuniao().Concat(Reunioes.MetodosReuniao()))
        Entidades.Gravar(New Entidade With {.Codigo = "E1", .Nome = "P1", .Tipo = TiposEntidade.Prospecto, .Particular = False})
        Entidades.Gravar(New Entidade With {.Codigo = "E2", .Tipo = TiposEntidade.Cliente, .Particular = False})
        ' Reunioes.Ficha finds an entity by code; Lista(Nothing) applies no type filter.
        Assert.Equal("P1 E2 2", $"{Reunioes.Ficha("E1").Nome} {Reunioes.Lista(TiposEntidade.Cliente).Single().Codigo} {Reunioes.Lista(Nothing).Count}")
    End Sub

    <Fact>
    Public Sub L38_ShowSalespersonMeetingCalendar()
        Dim comercial = Guid.NewGuid()
        For Each dia In {Today.AddHours(9), Today.AddHours(15), Today.AddDays(1), Today}
            ' Only the midnight entry equals Today, so it goes to another salesperson; this leaves
            ' the salesperson with 2 meetings today and 1 tomorrow.
            Reunioes.Gravar(Reuniao(If(dia = Today, Guid.NewGuid(), comercial), dia))
        Next
        Assert.Equal({$"{Today:d}:2", $"{Today.AddDays(1):d}:1"}, Reunioes.getComercialDiasReuniao(comercial).Select(Function(d) $"{d.Dia:d}:{d.NReunioes}"))
        Assert.Equal(2, Reunioes.getComercialDiaReunioes(comercial, Today).Count)
    End Sub

    <Fact>
    Public Sub Rules_BoxesAndDispatchOrders()
        ' An empty box with a blank position object gets one message naming all four missing
        ' fields.
        Dim erro = Falha(Sub() bllCaixas.Valida(New clsCaixa With {.Posicao_Logistica = New clsPosicao_Logistica}))
        Assert.True({"cliente", "localizador", "packinglist", "posição logistica"}.All(Function(t) erro.Contains(t)))
        ' B2 has no position, so the batch fails, and B1 is not stored either.
        Falha(Sub() Guardar(Caixa("B1"), Caixa("B2", Posicao:=Nothing)))
        Assert.Empty(bllCaixas.Lista())
        Dim vazio As New clsPedido_Expedicao With {.Cliente = New clsUtilizadores, .LocalizadorNCaixas = {New clsLocalizadorNCaixas, New clsLocalizadorNCaixas}.ToList()}
        ' A blank client with two blank locator lines produces a message of four non-empty lines.
        Assert.Equal(4, Falha(Sub() bllPedidos_Expedicao.Inserir(vazio)).Split(vbCrLf, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.Contains("pelo menos 1 caixa", Falha(Sub() bllPedidos_Expedicao.Valida(New clsPedido_Expedicao With {.Morada = Morada()})))
        Dim semPais = Pedido("R1", Gravar:=False)
        semPais.Morada.Pais = ""
        ' A blank country alone is refused, and no order was stored by any case.
        Assert.Contains("país", Falha(Sub() bllPedidos_Expedicao.Inserir(semPais)))
        Assert.Empty(bllPedidos_Expedicao.Lista())
    End Sub

    <Fact>
    Public Sub Rules_PickupValidation()
        Falha(Sub() Recolhas.Valida(Nothing))
        Dim r = Recolha(Dia:=-1)
        r.MoradaEntrega.Cidade = ""
        r.Volumes(0).Peso = 0
        ' A past date, a blank delivery city and zero weight are all reported in one message, and
        ' nothing is stored.
        Dim erro = Falha(Sub() Recolhas.Inserir(r))
        Assert.True({"anterior ao dia de hoje", "morada de entregua", "descrever a mercadoria"}.All(Function(t) erro.Contains(t)))
        Assert.Equal(0, Recolhas.NumeroRecolhasPendentes())
        Dim armazem = Recolha()
        armazem.Tipo = RecolhaTipos.Armazem
        armazem.MoradaEntrega = Nothing
        ' A warehouse pickup is valid without a delivery address but not without a pickup address.
        Assert.True(Recolhas.Valida(armazem))
        armazem.MoradaRecolha = Nothing
        Assert.Contains("morada de recolha", Falha(Sub() Recolhas.Valida(armazem)))
    End Sub

    <Fact>
    Public Sub Rules_VehicleRecords()
        ' Each case breaks one field of a valid refuelling; the key is the expected start of the
        ' message.
        Dim casos As New Dictionary(Of String, Action(Of Abastecimento)) From {
            {"Operador", Sub(x) x.Operador = ""}, {"Viatura", Sub(x) x.Viatura = Nothing}, {"Kms", Sub(x) x.KMs = 0}, {"Valor do", Sub(x) x.Valor = -1},
            {"Litros do", Sub(x) x.Litros = 0}, {"Valor AdBlue", Sub(x) x.ValorAdBlue = -0.5D}, {"Litros AdBlue", Sub(x) x.LitrosAdBlue = -1}, {"Posto", Sub(x) x.Posto = 0}}
        For Each caso In casos
            Dim mau = Abastecimento()
            caso.Value.Invoke(mau)
            Assert.StartsWith(caso.Key, Falha(Sub() Viaturas.RegistarAbastecimento(mau)))
            Assert.StartsWith(caso.Key, Falha(Sub() Viaturas.RegistarAbastecimentos({Abastecimento(), mau}.ToList())))
        Next
        Assert.Empty(Viaturas.ListaAbastecimentosViatura("V1", Today, Today))
        Falha(Sub() Viaturas.RegistarAbastecimentos(New List(Of Abastecimento)))
        ' A use record with no kilometres is refused, and an empty batch is refused too.
        Falha(Sub() Viaturas.RegistarUsoViaturas({New RegistoUsoViatura With {.Viatura = "V1", .Operador = "E1"}}.ToList()))
        Assert.Empty(Viaturas.ListaRegistarUsoViatura("V1", Today, Today))
    End Sub

    <Fact>
    Public Sub Rules_ComplaintsExportsAndMeetings()
        Falha(Sub() Reclamacoes.Valida(Nothing))
        Dim erro = Falha(Sub() PedidosExportacao.Inserir(New PedidoExportacao))
        ' The message names all three missing fields, and an empty waybill list is refused by
        ' InserirPedidos as well.
        Assert.True({"modelo", "operador", "cartas de porte"}.All(Function(t) erro.Contains(t)))
        Assert.Contains("cartas de porte", Falha(Sub() PedidosExportacao.InserirPedidos(Exportacao())))
        Assert.Empty(PedidosExportacao.getPedidosExportacaoPorExportar())
        Falha(Sub() Reunioes.Validar(Nothing))
        erro = Falha(Sub() Reunioes.Gravar(New Reuniao))
        ' An empty meeting is refused, with a message naming both the entity and the salesperson.
        Assert.True(erro.Contains("entidade") AndAlso erro.Contains("comercial"))
    End Sub

End Class
