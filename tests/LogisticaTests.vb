Public Class LogisticaTests
    Inherits BaseDados

    Private Shared Function Morada(Optional Cidade As String = "Lisboa") As clsMorada
        Return New clsMorada With {.Nome = "Loja", .Morada1 = "Rua 1", .CodigoPostal = "1000-001", .Cidade = Cidade, .Pais = "PT"}
    End Function

    Private Shared Function Caixa(Localizador As String, PackingList As String, Barcode As String, Posicao As String, Optional Pedido As String = Nothing) As clsCaixa
        Return New clsCaixa With {.Cliente = "C1", .Localizador = Localizador, .PackingList = PackingList, .Barcode = Barcode, .PedidoCliente = Pedido,
                                  .Posicao_Logistica = New clsPosicao_Logistica With {.Posicao_Logistica = Posicao}}
    End Function

    Private Shared Sub Guardar(ParamArray caixas As clsCaixa())
        bllCaixas.Inserir(caixas.ToList())
    End Sub

    Private Shared Function Loc(Localizador As String, NCaixas As Integer) As List(Of clsLocalizadorNCaixas)
        Return New List(Of clsLocalizadorNCaixas) From {New clsLocalizadorNCaixas With {.Localizador = Localizador, .NCaixas = NCaixas}}
    End Function

    Private Shared Function NovoPedido(Referencia As String, Optional Servico As String = "EXP") As clsPedido_Expedicao
        Return New clsPedido_Expedicao With {.Cliente = New clsUtilizadores With {.Username = "C1"}, .Referencia = Referencia, .Morada = Morada(),
            .Servico = Servico, .LocalizadorNCaixas = Loc("LOC1", 2)}
    End Function

    Private Shared Function Pedido(Referencia As String, Optional Servico As String = "EXP") As clsPedido_Expedicao
        Dim umPedido = NovoPedido(Referencia, Servico)
        bllPedidos_Expedicao.Inserir(umPedido)
        Return umPedido
    End Function

    Private Shared Function Recolha(Optional Estafeta As String = Nothing, Optional Dia As Integer = 0) As Recolha
        Return New Recolha With {.Tipo = RecolhaTipos.Cliente, .Cliente = "C1", .Filial = "LIS", .Estafeta = Estafeta, .DataRecolhaPedida = Today.AddDays(Dia),
            .MoradaRecolha = Morada("Porto"), .MoradaEntrega = Morada(), .Volumes = New List(Of RecolhaVolume) From {New RecolhaVolume With {.Peso = 5, .Volumes = 2}}}
    End Function

    <Fact>
    Public Sub L1_MaintainBoxRecords()
        Guardar(Caixa("LOC1", "PL1", "B1", "A1"), Caixa("LOC2", "PL1", "B2", "A1"), Caixa("LOC3", "PL2", "B3", "A2"))
        Dim b1 = bllCaixas.Lista("C1").Single(Function(c) c.Barcode = "B1")
        b1.Localizador = "LOC9"
        bllCaixas.Alterar(b1)
        Assert.Equal("LOC9 A1", $"{bllCaixas.Ficha(b1.Caixa).Localizador} {bllCaixas.Ficha(b1.Caixa).Posicao_Logistica.Posicao_Logistica}")
        Assert.Single(bllCaixas.Lista("C1", "LOC9"))
        bllCaixas.Eliminar(b1.Caixa)
        bllCaixas.Eliminar(bllCaixas.Lista().Take(1).Select(Function(c) c.Caixa).ToList())
        bllCaixas.Inserir(Caixa("LOC4", "PL2", "B4", "A2"))
        Assert.Equal(2, bllCaixas.Lista().Count)
    End Sub

    <Fact>
    Public Sub L2_CheckPackingListAndEmailDifferences()
        Guardar(Caixa("LOC1", "PL1", "B1", "A1"), Caixa("LOC1", "PL1", "B2", "A1"), Caixa("LOC1", "PL1", "B3", "A1"), Caixa("LOC2", "PL1", "B4", "A1"))
        Dim documentada As New PackingListCaixas With {.PackingList = "pl1", .Localizadores = Loc("loc1", 3)}
        documentada.Localizadores.AddRange(Loc("LOC3", 2))
        Dim resultado = bllCaixas.ValidaPackingList("C1", New List(Of PackingListCaixas) From {documentada})
        Assert.Equal({"loc1:3:3", "LOC3:2:0", "LOC2:0:1"}, resultado.Single().Localizadores.Select(Function(l) $"{l.Localizador}:{l.NCaixas}:{l.Picadas}"))

        Assert.Throws(Of Exception)(Sub() bllCaixas.Enviar_Email("C1", resultado, "op@t.pt", "op"))
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C1", .Nome = "Cliente", .Particular = False, .EmailsValidacaoPackingList = "a@c1.pt;b@c1.pt",
                                                          .LogisticaModeloEmailValidacaoPackingList = "Divergencias"})
        bllCaixas.Enviar_Email("C1", resultado, "op@t.pt", "op")
        Dim mensagem = EmailsEnviados().Single()
        Assert.True({"a@c1.pt", "op@t.pt", "LOC3"}.All(Function(t) mensagem.Contains(t)))
    End Sub

    <Fact>
    Public Sub L3_FindClientBoxesAndPositions()
        Guardar(Caixa("LOC1", "PL1", "B1", "A1", "P1"), Caixa("LOC1", "PL1", "B2", "A2", "P1"), Caixa("LOC2", "PL2", "B3", "A3", "P2"))
        Assert.Equal({"LOC1", "LOC2"}, bllCaixas.getClienteLocalizadores("C1"))
        Assert.Empty(bllCaixas.getClienteLocalizadores("C1", True))
        Assert.Equal({"P1", "P2", "PL1", "PL2"}, bllCaixas.getClientePedidos("C1").Concat(bllCaixas.getClientePackingLists()))
        Assert.Equal({2, 1}, bllCaixas.getClientesLocalizadorCaixas("C1").Select(Function(l) l.NCaixas))
        Assert.Equal("PL2", bllCaixas.getClientesLocalizadorCaixas(Pesquisa:="LOC2").Single().PackingList)
        Assert.Equal(2, bllCaixas.PedidoClienteCaixas("C1", "P1").Single().NCaixas)
        Assert.Equal({"A1", "A2"}, bllCaixas.LocalizadorPosicoes("C1", "LOC1").Select(Function(p) p.Posicao_Logistica))
        Assert.Equal({"A1", "A2"}, bllCaixas.CaixaLocalizadorPosicoes("B2").Select(Function(p) p.Posicao_Logistica))
    End Sub

    <Fact>
    Public Sub L4_PrintBoxAndPackingListLabels()
        Dim pl = bllCaixas.CriarPackingListCaixas("C1")
        bllCaixas.InserirEntradaCaixas(New EntradaCaixas With {.PackingList = pl, .Caixas = New List(Of EntradaCaixa) From {New EntradaCaixa With {.Localizador = "LOC7", .NCaixas = 2}}})
        Dim etiquetas = Texto(bllCaixas.Etiquetas(New List(Of clsCaixa) From {Caixa("LOC1", pl, "B1", "A1"), Caixa("LOC1", pl, "B2", "A1")}))
        Assert.True(etiquetas.Contains("B1") AndAlso etiquetas.Contains("B2"))
        Assert.Contains("LOC7", Texto(bllCaixas.EtiquetasLogisticaPackingListPDF(pl)))
        Assert.Contains(pl, Texto(bllCaixas.EtiquetasEntradaCaixas(pl)))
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
        Assert.Equal("A2", lst.Single(Function(c) c.Barcode = "B2").Posicao_Logistica.Posicao_Logistica)
        Assert.True(lst.Single(Function(c) c.Barcode = "B1").DataPicagem.HasValue)
        Assert.True(EntradasCaixa.getClientePackingListsEntradaCaixas("C1").Single().Fechada)
        Assert.Throws(Of Exception)(Sub() bllCaixas.InserirCaixaBarcode("PL-X", "A1", "B3"))
    End Sub

    <Fact>
    Public Sub L6_RegisterGoodsInOfBoxes()
        Dim pl = bllCaixas.CriarPackingListCaixas("C1")
        Dim entrada As New EntradaCaixas With {.PackingList = pl, .Operador = "op", .Caixas = New List(Of EntradaCaixa) From {
            New EntradaCaixa With {.Localizador = "LOC1", .NCaixas = 3}, New EntradaCaixa With {.Localizador = "LOC2", .NCaixas = 1}}}
        Assert.Empty(bllCaixas.InserirEntradaCaixas(entrada))
        Assert.Equal(2, bllCaixas.InserirEntradaCaixas(New EntradaCaixas With {.PackingList = pl, .Caixas = New List(Of EntradaCaixa) From {New EntradaCaixa}}).Count)
        Assert.Equal({pl}, bllCaixas.getClientePackingListEntradaCaixas("C1"))
        Assert.Equal(4, EntradasCaixa.getClientePackingListsEntradaCaixas("C1").Single().NCaixas)
        Assert.Equal(2, EntradasCaixa.getClienteCaixasEntradaCaixas(pl).Count)
        bllCaixas.InserirCaixaBarcode(pl, "A1", "LOC1")
        Dim linha = bllCaixas.getEntradaStocksReport(pl).Rows(0)
        Assert.Equal("LOC1 3 1", $"{linha("Localizador")} {linha("Documentadas")} {linha("Recebidas")}")
        bllCaixas.FinalizarPackingList(pl, "LOC1")
        Assert.Single(bllCaixas.InserirEntradaCaixas(entrada))
        EntradasCaixa.AbrirPackingList(pl)
        Assert.Empty(bllCaixas.InserirEntradaCaixas(entrada))
        Sql("INSERT INTO LogisticaModelos (Modelo, Tipo, Nome) VALUES (1, 1, 'Entrada CSV'), (2, 2, 'Pedidos CSV')")
        Assert.Equal("Entrada CSV", ModelosLogisticas.getModelosEntradaCaixas(TiposModelosLogistica.EntradaCaixas).Single().Nome)
    End Sub

    <Fact>
    Public Sub L7_SyncPackingListsWithClient()
        Guardar(Caixa("LOC1", "PL1", "B1", "A1"), Caixa("LOC1", "PL1", "B2", "A1"), Caixa("LOC2", "PL2", "B3", "A1"))
        bllCaixas.FinalizarPackingList("PL1", "B2")
        bllCaixas.FinalizarPackingList("PL2", "B3")
        bllCaixas.saveBarcodePedidoCliente("C1", New List(Of BarCodePedidoCliente) From {New BarCodePedidoCliente With {.Barcode = "B1", .PedidoCliente = "P9"}})
        Assert.Equal({"P9"}, bllCaixas.getClientePedidos("C1"))
        Assert.Equal({"B1", "B2"}, bllCaixas.getPackingListNotSend("C1").Single(Function(p) p.PackingList = "PL1").Barcodes)
        bllCaixas.setPackingListsSendData("C1", New List(Of String) From {"PL1"})
        Assert.Equal("PL2", bllCaixas.getPackingListNotSend("C1").Single().PackingList)
    End Sub

    <Fact>
    Public Sub L8_MaintainWarehousePositions()
        bllPosicoes_Logisticas.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "A1", .Descricao = "Corredor A"})
        bllPosicoes_Logisticas.Inserir(New clsPosicao_Logistica With {.Posicao_Logistica = "B1", .Descricao = "Corredor B"})
        bllPosicoes_Logisticas.Alterar(New clsPosicao_Logistica With {.Posicao_Logistica = "A1", .Descricao = "Cais"})
        Assert.Equal("Cais", bllPosicoes_Logisticas.Ficha("A1").Descricao)
        bllPosicoes_Logisticas.Eliminar("B1")
        Assert.Equal("A1", bllPosicoes_Logisticas.Lista().Single().Posicao_Logistica)
    End Sub

    <Fact>
    Public Sub L9_CreateEditDeleteDispatchOrder()
        Dim codigo = bllPedidos_Expedicao.NextCode()
        Assert.Equal(codigo + 1, bllPedidos_Expedicao.NextCode())
        Dim a As clsPedido_Expedicao = Pedido("R1"), b = Pedido("R2")
        Assert.Equal({codigo + 2, codigo + 3}, bllPedidos_Expedicao.Lista().Select(Function(p) p.Numero))
        a.Referencia = "R1B"
        a.Morada.Cidade = "Faro"
        bllPedidos_Expedicao.Alterar(a)
        Dim ficha = bllPedidos_Expedicao.Ficha(a.Pedido_Expedicao)
        Assert.Equal("R1B Faro C1 LOC1", $"{ficha.Referencia} {ficha.Morada.Cidade} {ficha.Cliente.Username} {ficha.LocalizadorNCaixas.Single().Localizador}")
        bllPedidos_Expedicao.Eliminar(a.Pedido_Expedicao)
        Assert.Null(bllPedidos_Expedicao.Ficha(a.Pedido_Expedicao))
        bllPedidos_Expedicao.Inserir(New List(Of clsPedido_Expedicao) From {NovoPedido("R3"), NovoPedido("R4")})
        Assert.Equal(3, bllPedidos_Expedicao.Lista().Count)
    End Sub

    <Fact>
    Public Sub L10_FindAndListDispatchOrders()
        Pedido("R1")
        Dim b = Pedido("R2", "UPS")
        Assert.Equal("R2", bllPedidos_Expedicao.Ficha(b.Numero).Referencia)
        Assert.Equal(2, bllPedidos_Expedicao.Lista(enumPedidoExpedicaoEstado.Novo, Today, "C1").Count)
        Assert.Equal(2, bllPedidos_Expedicao.Lista(enumPedidoExpedicaoEstado.Novo, Today.AddDays(-1), Today, "").Count)
        Assert.Equal(2, bllPedidos_Expedicao.NumeroPedidosSemExpedicao())
        Assert.Equal({b.Numero, 0L}, {bllPedidos_Expedicao.getPedidoExpedicaoReferencia("C1", "R2"), bllPedidos_Expedicao.getPedidoExpedicaoReferencia("C1", "R9")})
        Assert.Equal(2, bllPedidos_Expedicao.Historico("C1", Today, Today, "", Nothing).Count)
        Assert.Equal("R2", bllPedidos_Expedicao.Historico("C1", Today, Today, "", New List(Of String) From {"UPS"}).Single().Referencia)
    End Sub

    <Fact>
    Public Sub L11_ScanBoxesIntoDispatchOrder()
        Guardar(Caixa("LOC1", "PL1", "B1", "A1"), Caixa("LOC1", "PL1", "B2", "A1"))
        Dim id = Pedido("R1").Pedido_Expedicao
        Dim saida = bllPedidos_Expedicao.RegistarCaixa(id, "B1", "CP1")
        Assert.True(saida.Carta_Porte = "CP1" AndAlso saida.DataSaida.HasValue)
        Assert.Throws(Of Exception)(Function() bllPedidos_Expedicao.RegistarCaixa(id, "B1", "CP1"))
        Dim ficha = bllPedidos_Expedicao.Ficha(id)
        Assert.Equal(enumPedidoExpedicaoEstado.EmPreparacao, ficha.Estado)
        Assert.Equal(1, ficha.LocalizadorNCaixas.Single().Picadas)
        Assert.Equal({"LOC1"}, bllCaixas.getClienteLocalizadores("C1", True))
        bllPedidos_Expedicao.Finalizar(id, "op")
        Assert.Equal(enumPedidoExpedicaoEstado.Expedido, bllPedidos_Expedicao.Ficha(id).Estado)
        Assert.Equal(0, bllPedidos_Expedicao.NumeroPedidosSemExpedicao())
    End Sub

    <Fact>
    Public Sub L12_PrintDispatchOrderReport()
        Guardar(Caixa("LOC1", "PL1", "B1", "A1"))
        Dim id = Pedido("R1").Pedido_Expedicao
        bllPedidos_Expedicao.RegistarCaixa(id, "B1", "CP1")
        Dim relatorio = Texto(bllPedidos_Expedicao.ReportPDF(id))
        Assert.True({"R1", "LOC1", "CP1", "Lisboa"}.All(Function(t) relatorio.Contains(t)))
    End Sub

    <Fact>
    Public Sub L13_ExchangeDispatchOrdersWithClient()
        Guardar(Caixa("LOC1", "PL1", "B1", "A1"), Caixa("LOC1", "PL1", "B2", "A1"))
        Dim automatico As New PedidoExpedicaoAutomatico With {.Cliente = "C1", .Referencia = "R1", .Morada = Morada(), .LocalizadorNCaixas = Loc("LOC1", 1)}
        Dim retorno = bllPedidos_Expedicao.InserirPedidoExpedicaoAutomatico(automatico)
        Assert.Empty(retorno.Erros)
        automatico.LocalizadorNCaixas(0).NCaixas = 5
        Dim recusado = bllPedidos_Expedicao.InserirPedidoExpedicaoAutomatico(automatico)
        Assert.Equal("2 0", $"{recusado.Erros.Count} {recusado.Numero}")
        Dim id = bllPedidos_Expedicao.Ficha(retorno.Numero).Pedido_Expedicao
        bllPedidos_Expedicao.RegistarCaixa(id, "B1", "CP1")
        bllPedidos_Expedicao.Finalizar(id, "op")
        Dim enviar = bllPedidos_Expedicao.getPedidosExpedicaoNotSend("C1").Single()
        Assert.Equal("CP1 B1", $"{enviar.Carta_Porte} {enviar.Caixas.Single()}")
        bllPedidos_Expedicao.setPedidosExpedicaoSendData("C1", New List(Of Guid) From {id})
        Assert.Empty(bllPedidos_Expedicao.getPedidosExpedicaoNotSend("C1"))
        Dim estados = bllPedidos_Expedicao.getEstadosNotSend("C1")
        Assert.Equal({enumPedidoExpedicaoEstado.Novo, enumPedidoExpedicaoEstado.EmPreparacao, enumPedidoExpedicaoEstado.Expedido}, estados.Select(Function(e) e.Estado))
        bllPedidos_Expedicao.setEstadosSendData(estados)
        Assert.Empty(bllPedidos_Expedicao.getEstadosNotSend("C1"))
    End Sub

    <Fact>
    Public Sub L14_BookOrEditPickup()
        Dim r = Recolha(), re = Recolha()
        Recolhas.Inserir(r)
        Recolhas.InserirRE(re)
        Recolhas.InserirEnvialia(Recolha())
        Assert.Equal("R000001 Nova RE000001", $"{r.Numero} {r.Estado} {re.Numero}")
        r.Observacoes = "Portão azul"
        Recolhas.Alterar(r)
        Dim ficha = Recolhas.Ficha(r.ID)
        Assert.Equal("Portão azul Porto 5", $"{ficha.Observacoes} {ficha.MoradaRecolha.Cidade} {ficha.Volumes.Single().Peso}")
        Assert.Equal(2, Recolhas.NumeroRecolhasPendentes())
    End Sub

    <Fact>
    Public Sub L15_FindAndListPickups()
        Dim hoje = Recolha(), amanha = Recolha(Dia:=1)
        Recolhas.Inserir(hoje)
        Recolhas.Inserir(amanha)
        Assert.Equal(amanha.ID, Recolhas.Ficha(amanha.Numero).ID)
        Assert.Equal(2, Recolhas.Lista("LIS", RecolhaTipos.Cliente).Count)
        Assert.Equal(2, Recolhas.Lista("LIS", RecolhaTipos.Cliente, "", Today, Today.AddDays(1)).Count)
        Assert.Equal(hoje.ID, Recolhas.Lista("LIS", RecolhaTipos.Cliente, Today).Single().ID)
        Assert.Equal(2, Recolhas.Lista("C1", Today, Today.AddDays(1)).Count)
        Assert.Equal(2, Recolhas.NumeroRecolhasPendentes())
        Sql("INSERT INTO RecolhasTiposVolume (Tipo, Descricao) VALUES ('CX', 'Caixa'), ('PL', 'Palete')")
        Assert.Equal({"CX", "PL"}, Recolhas.getTiposVolume().Select(Function(v) v.Tipo))
    End Sub

    <Fact>
    Public Sub L16_ExchangePickupsWithPartners()
        Dim externa As New Recolha With {.Tipo = RecolhaTipos.Cliente, .Estado = RecolhaEstados.Nova, .RecolhaExt = "EXT1", .ServicoMarcado = "EXP"}
        Assert.Throws(Of Exception)(Sub() Recolhas.RegistarRecolha(externa))
        externa.NCaixasMarcadas = 2
        Recolhas.RegistarRecolha(externa)
        Assert.Equal("EXT1", Recolhas.Ficha(externa.Numero).RecolhaExt)
        Recolhas.RegistarRecolhaExterna(New clsCartas_Porte With {.CartaPorte = "A1", .Cliente = "C1", .Data = Today, .Total_Pacotes = 3, .CidadeRemetente = "Porto"})
        Dim daCarta = Recolhas.Lista("C1", Today, Today).Single()
        Assert.Equal("A1 Porto 3", $"{daCarta.Carta_Porte} {daCarta.MoradaRecolha.Cidade} {daCarta.NCaixasMarcadas}")
        Sql($"INSERT INTO Cartas_Porte (ID, Serie, Carta_Porte, CartaPorte, CartaPorteRecolha, Recolha_Exportada) VALUES ('{Guid.NewGuid()}', 'A', 1, 'A1', 1, 0), ('{Guid.NewGuid()}', 'A', 2, 'A2', 1, 1)")
        Assert.Equal("A1", Recolhas.getRecolhasTransportaPorExportar().Single().CartaPorte)
    End Sub

    <Fact>
    Public Sub L17_ChangePickupState()
        Dim r = Recolha()
        Recolhas.Inserir(r)
        Recolhas.AlterarEstado(r.ID, "op", "Cliente ausente", RecolhaEstados.NaoRecolhida)
        Assert.Equal(RecolhaEstados.NaoRecolhida, Recolhas.Ficha(r.ID).Estado)
        Assert.Equal(0, Recolhas.NumeroRecolhasPendentes())
    End Sub

    <Fact>
    Public Sub L18_AssignOrTransferCourier()
        Dim r = Recolha(), daRota = Recolha()
        Recolhas.Inserir(r)
        Assert.Throws(Of Exception)(Sub() Recolhas.AtribuirEstafeta(New AtribuirRecolhaEstafeta With {.Recolha = r.ID, .Operador = "op"}))
        Assert.Throws(Of Exception)(Sub() Recolhas.AtribuirEstafeta(New AtribuirRecolhaEstafeta With {.Estafeta = "E2", .PorDefeito = True, .Operador = "op"}))
        Recolhas.AtribuirEstafeta(New AtribuirRecolhaEstafeta With {.Recolha = r.ID, .Estafeta = "E1", .Operador = "op"})
        Assert.Equal("E1 Atribuida", $"{Recolhas.Ficha(r.ID).Estafeta} {Recolhas.Ficha(r.ID).Estado}")
        Recolhas.AtribuirEstafeta(New AtribuirRecolhaEstafeta With {.Rota = "RT1", .Estafeta = "E2", .PorDefeito = True, .Operador = "op"})
        daRota.Rota = "RT1"
        Recolhas.Inserir(daRota)
        Assert.Equal("E2", Recolhas.Ficha(daRota.ID).Estafeta)
        Recolhas.RegistarRecolhaAlteracaoEstafeta(r.ID, "E3", "op")
        Assert.Equal("E3", Recolhas.Ficha(r.ID).Estafeta)
        Recolhas.TransferirRecolhas(New List(Of RecolhaTransferencia) From {New RecolhaTransferencia With {.Recolha = r.ID, .Estafeta = "E4", .Filial = "POR", .Operador = "op"}})
        Assert.Equal("E4 POR", $"{Recolhas.Ficha(r.ID).Estafeta} {Recolhas.Ficha(r.ID).Filial}")
    End Sub

    <Fact>
    Public Sub L19_RunCourierPickupRound()
        Dim a = Recolha("E1"), b = Recolha("E1"), c = Recolha("E2"), d = Recolha("E2")
        For Each r In {a, b, c, d}
            Recolhas.Inserir(r)
        Next
        Assert.Equal(2, Recolhas.Lista("E1", Today, "op").Count)
        Assert.False(Recolhas.Ficha(a.ID).Lida)
        Assert.Contains(b.Numero, Texto(Recolhas.GerarGuiaEstafetaRecolhas("E1", Today, "João")))
        Assert.True(Recolhas.Ficha(a.ID).Lida)
        Recolhas.MarcarComoLida(New List(Of Guid) From {c.ID})
        Recolhas.RegistarLeitura(New List(Of String) From {d.Numero})
        Assert.True(Recolhas.Lista(New List(Of String) From {c.Numero, d.Numero}, "op").All(Function(r) r.Lida))
        Recolhas.RegistarRecolhas(New List(Of RegistoRecolha) From {New RegistoRecolha With {.Recolha = a.ID, .Estado = RecolhaEstados.Recolhida, .Operador = "E1"}})
        Assert.Equal(b.ID, Recolhas.getEstafetaRecolhas("E1").Single().ID)
    End Sub

    <Fact>
    Public Sub L20_MaintainVehicles()
        Viaturas.Gravar(New Viatura With {.Matricula = "AA-00-01", .Filial = "LIS", .Operacional = True})
        Viaturas.Gravar(New Viatura With {.Matricula = "AA-00-02", .Filial = "POR", .Operacional = True})
        Viaturas.Gravar(New Viatura With {.Matricula = "AA-00-02", .Filial = "POR", .Descricao = "Avariada"})
        Assert.Equal("Avariada", Viaturas.Ficha("AA-00-02").Descricao)
        Assert.Equal("AA-00-01", Viaturas.Lista().Single().Matricula)
        Assert.Equal("AA-00-02", Viaturas.Lista("POR").Single().Matricula)
        Viaturas.Eliminar("AA-00-01")
        Assert.Single(Viaturas.Lista(False))
        Sql("INSERT INTO ViaturasTiposManutencao (Tipo) VALUES ('Pneus'), ('Revisão')")
        Assert.Equal({"Pneus", "Revisão"}, Viaturas.getTiposManutencao())
    End Sub

    Private Shared Function Abastecimento(Viatura As String, Optional Estafeta As String = "E1") As Abastecimento
        Return New Abastecimento With {.Viatura = Viatura, .Operador = Estafeta, .KMs = 1000, .Valor = 50, .Litros = 30, .Posto = 1}
    End Function

    <Fact>
    Public Sub L21_RecordRefuelling()
        Sql("INSERT INTO PostosAbastecimento (Posto, Nome) VALUES (1, 'Posto Lisboa'), (2, 'Posto Porto')")
        Assert.Equal(2, Viaturas.ListaPostosAbastecimento().Count)
        Viaturas.RegistarAbastecimento(Abastecimento("AA-00-01"))
        Viaturas.RegistarAbastecimentos(New List(Of Abastecimento) From {Abastecimento("AA-00-01", "E2"), Abastecimento("AA-00-02")})
        Assert.Equal({"E1", "E2"}, Viaturas.ListaAbastecimentosViatura("AA-00-01", Today, Today).Select(Function(x) x.Operador))
        Assert.Equal(2, Viaturas.ListaAbastecimentosViaturasEstafeta("E1", Today, Today).Count)
    End Sub

    <Fact>
    Public Sub L22_RecordVehicleUse()
        Viaturas.RegistarUsoViaturas(New List(Of RegistoUsoViatura) From {New RegistoUsoViatura With {.Viatura = "AA-00-01", .Operador = "E1", .KMs = 120},
            New RegistoUsoViatura With {.Viatura = "AA-00-02", .Operador = "E1", .KMs = 80}})
        Assert.Equal(120, Viaturas.ListaRegistarUsoViatura("AA-00-01", Today, Today).Single().KMs)
        Assert.Equal(2, Viaturas.ListaUsoViaturasEstafeta("E1", Today, Today).Count)
    End Sub

    Private Shared Function Reclamacao(Carta_Porte As String, Optional Tipo As String = Nothing) As Reclamacao
        Dim umaReclamacao As New Reclamacao With {.Carta_Porte = Carta_Porte, .TipoId = Tipo, .Operador = "op"}
        Reclamacoes.Inserir(umaReclamacao)
        Return umaReclamacao
    End Function

    <Fact>
    Public Sub L23_RecordOrEditComplaint()
        Dim a = Reclamacao("A1")
        Dim b As New Reclamacao With {.Carta_Porte = "A2", .Descricao = "Dano"}
        Reclamacoes.Gravar(b)
        Assert.Equal({1L, 2L}, {a.Numero, b.Numero})
        b.Descricao = "Caixa partida"
        Reclamacoes.Gravar(b)
        a.Carta_Porte = "A9"
        Reclamacoes.Alterar(a)
        Dim abertas = Reclamacoes.ListaAbertas().Rows.Cast(Of DataRow)()
        Assert.Equal({"A9 ", "A2 Caixa partida"}, abertas.Select(Function(r) $"{r("Carta_Porte")} {r("Descricao")}"))
    End Sub

    <Fact>
    Public Sub L24_CloseOrReopenComplaint()
        Dim r = Reclamacao("A1")
        Assert.Throws(Of Exception)(Sub() Reclamacoes.Fechar(r))
        r.ObservacoesFecho = "Reembolsado"
        r.OperadorFecho = "chefe"
        Reclamacoes.Fechar(r)
        Assert.Equal(0, Reclamacoes.ListaAbertas().Rows.Count)
        Dim fechada = Reclamacoes.ListaHistorico(Today, Today).Rows(0)
        Assert.Equal("True Reembolsado chefe", $"{fechada("Fechada")} {fechada("ObservacoesFecho")} {fechada("OperadorFecho")}")
        Reclamacoes.Reabrir(r)
        Assert.Equal(1, Reclamacoes.ListaAbertas().Rows.Count)
    End Sub

    <Fact>
    Public Sub L25_AttachFilesToComplaint()
        Dim pasta = IO.Directory.CreateTempSubdirectory().FullName
        Dim original = IO.Path.Combine(pasta, "fatura.pdf")
        IO.File.WriteAllText(original, "%PDF")
        bllConfiguracao.Inserir(New clsParametros With {.PastaAnexos = pasta})
        Dim r = Reclamacao("A1")
        Assert.Throws(Of Exception)(Sub() Reclamacoes.InserirAnexo(New ReclamacaoAnexo With {.Reclamacao = r.ID, .Numero = r.Numero, .Caminho = original & ".x", .Operador = "op"}))
        Dim anexo As New ReclamacaoAnexo With {.Reclamacao = r.ID, .Numero = r.Numero, .Caminho = original, .Operador = "op"}
        Reclamacoes.InserirAnexo(anexo)
        Assert.Equal({"fatura.pdf", IO.Path.Combine(pasta, "1")}, {anexo.Nome, IO.Path.GetDirectoryName(anexo.Caminho)})
        Assert.True(IO.File.Exists(anexo.Caminho))
        Assert.Equal(1L, Reclamacoes.ListaAbertas().Rows(0)("Anexos"))
        Reclamacoes.EliminarAnexo(anexo)
        Assert.False(IO.File.Exists(anexo.Caminho))
        Assert.Equal(0L, Reclamacoes.ListaAbertas().Rows(0)("Anexos"))
        IO.Directory.Delete(pasta, True)
    End Sub

    <Fact>
    Public Sub L26_ListComplaintsAndTypes()
        Sql("INSERT INTO TiposReclamacao (Tipo, Descricao) VALUES (1, 'Atraso'), (2, 'Dano')")
        Assert.Equal(2, Reclamacoes.getTiposReclamacao().Count)
        Assert.Equal("Dano", Reclamacoes.getTipoReclamacao(2).Descricao)
        Reclamacao("A1", "2")
        Reclamacao("A2", "1")
        Assert.Equal({"Dano", "Atraso"}, Reclamacoes.ListaHistorico(Today, Today).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("TipoDescricao"))))
    End Sub

    Private Shared Function Sessao(Empresa As String) As SessaoPicagem
        Dim umaSessao As New SessaoPicagem With {.Empresa = Empresa, .Filial = "LIS", .Operador = "op"}
        SessoesPicagem.Inserir(umaSessao)
        Return umaSessao
    End Function

    <Fact>
    Public Sub L27_OpenFindCloseScanSession()
        Dim a = Sessao("CTTEX"), b = Sessao("CTTEX")
        Assert.Equal("1 2", $"{a.Sessao} {b.Sessao}")
        Assert.Equal(2, SessoesPicagem.Lista("CTTEX", "LIS").Count)
        Assert.Empty(SessoesPicagem.Lista("CTTEX", Today.AddDays(-1), "LIS"))
        SessoesPicagem.Fechar(a.Sessao)
        Assert.True(SessoesPicagem.Ficha(a.Sessao).Fechada And Not SessoesPicagem.Ficha(b.Sessao).Fechada)
    End Sub

    <Fact>
    Public Sub L28_RecordScans()
        Dim aberta = Sessao("TRANS"), fechada = Sessao("TRANS")
        SessoesPicagem.Fechar(fechada.Sessao)
        SessoesPicagem.InserirLeitura(New Picagem With {.Sessao = aberta.Sessao, .CartaPorte = "A1", .BarCode = "A1-1"})
        Dim erros = SessoesPicagem.InserirLeituras(New List(Of Picagem) From {New Picagem With {.Sessao = aberta.Sessao, .CartaPorte = "A1", .BarCode = "A1-1"},
            New Picagem With {.Sessao = aberta.Sessao, .CartaPorte = "A2", .BarCode = "A2-1"}, New Picagem With {.Sessao = fechada.Sessao, .BarCode = "A3-1"}})
        Assert.Equal({"A1-1", "A3-1"}, erros.Select(Function(e) e.BarCode))
        Dim umaSessao As New SessoesPicagem()
        umaSessao.InserirCaixa(New SessaoPicagemCaixa With {.Sessao = aberta.Sessao, .CartaPorte = "A1", .Barcode = "CX1"})
        umaSessao.InserirErro(New SessaoPicagemErro With {.Sessao = aberta.Sessao, .Barcode = "ZZ", .Erro = "Desconhecido"})
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM SessoesPicagemErros WHERE Barcode = 'ZZ'"))
        SessoesPicagem.EliminarCartaPorte(aberta.Sessao, "A1", "op")
        Assert.Equal("A2-1", SessoesPicagem.Ficha(aberta.Sessao).Leituras.Single().BarCode)
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM SessoesPicagemCaixas"))
    End Sub

    <Fact>
    Public Sub L29_PrintScanSessionSheet()
        Dim ctt = Sessao("cttex"), outra = Sessao("TRANS")
        SessoesPicagem.InserirLeitura(New Picagem With {.Sessao = outra.Sessao, .CartaPorte = "A1", .BarCode = "A1-1"})
        Dim filial As New Filial With {.Filial = "LIS", .Morada = Morada(), .Centro = Morada("Centro Norte")}
        Dim folhas = SessoesPicagem.Imprimir(SessoesPicagem.Ficha(ctt.Sessao), filial)
        Assert.Equal(2, folhas.Count)
        Assert.Contains("Centro Norte", Texto(folhas(1)))
        Assert.Contains("A1-1", Texto(SessoesPicagem.Imprimir(SessoesPicagem.Ficha(outra.Sessao), filial).Single()))
    End Sub

    <Fact>
    Public Sub L30_RunBackgroundTaskQueue()
        Sql("INSERT INTO TransTalkTipos (Tipo, Descricao) VALUES ('Email', 'Envio de e-mail'), ('Fatura', 'Faturação')")
        Assert.Equal(2, TransTasks.Tipos().Count)
        Dim devida As New Classes.Task With {.Tipo = "Email", .DataAgendada = Now.AddMinutes(-1)}, todas As New PesquisaTransTalkPendentes
        TransTasks.Gravar(devida)
        TransTasks.Gravar(New Classes.Task With {.Tipo = "Fatura", .DataAgendada = Now.AddDays(1)})
        Assert.Equal(2, TransTasks.Lista().Count)
        Assert.Equal(devida.ID, TransTasks.ListaPendentes(todas).Single().ID)
        TransTasks.RegistarInicioExecucao(devida.ID)
        Assert.Empty(TransTasks.ListaPendentes(todas))
        devida.Resultado = "Enviado"
        TransTasks.RegistarExecucao(devida)
        Assert.Equal("Enviado", TransTasks.Historico(todas).Single().Resultado)
        TransTasks.Reset(devida.ID, "op")
        Assert.Single(TransTasks.ListaPendentes(todas))
        TransTasks.Arquivar(devida.ID, "op")
        Assert.Empty(TransTasks.ListaPendentes(todas))
        Assert.Single(TransTasks.Historico(todas))
        TransTasks.GravarTransTalkSchedule(New TalkSchedule With {.Tipo = "Relatorio", .IntervaloMinutos = 60, .Ativo = True})
        TransTasks.GravarTransTalkSchedule(New TalkSchedule With {.Tipo = "Relatorio", .IntervaloMinutos = 60, .Ativo = False})
        TransTasks.AgendarTasks()
        TransTasks.AgendarTasks()
        Assert.Single(TransTasks.ListaPendentes(todas))
    End Sub

    <Fact>
    Public Sub L31_CloseBillingRun()
        TransTasks.FinalizarFaturacao("op")
        Dim tarefa = TransTasks.ListaPendentes(New PesquisaTransTalkPendentes).Single()
        Assert.Equal("FinalizarFaturacao op", $"{tarefa.Tipo} {tarefa.Operador}")
    End Sub

    <Fact>
    Public Sub L32_SendSms()
        TransTasks.EnviarSms("912345678", "A sua encomenda chega hoje")
        Assert.Equal("A sua encomenda chega hoje", CStr(Sql("SELECT Mensagem FROM SmsEnviar WHERE Telefone = '912345678'")))
    End Sub

    <Fact>
    Public Sub L33_MaintainAndRunTransTalkSchedules()
        Dim agenda As New TalkSchedule With {.Tipo = "Email", .Descricao = "Diário", .IntervaloMinutos = 1440, .ProximaExecucao = Now.AddDays(1), .Ativo = True}
        TransTasks.GravarTransTalkSchedule(agenda)
        TransTasks.DuplicarTransTalkSchedule(agenda.ID, "op")
        agenda.Descricao = "Semanal"
        TransTasks.GravarTransTalkSchedule(agenda)
        Assert.Equal({"Diário", "Semanal"}, TransTasks.ListaTalksSchedule("Email").Select(Function(s) s.Descricao))
        TransTasks.EliminarTransTalkSchedule(agenda.ID, "op")
        Dim copia = TransTasks.ListaTalksSchedule("Email").Single()
        TransTasks.AgendarTasks()
        Assert.Empty(TransTasks.ListaPendentes(New PesquisaTransTalkPendentes))
        TransTasks.ExecutarTransTalkSchedule(copia.ID, "op")
        Assert.Equal(copia.ID, TransTasks.ListaPendentes(New PesquisaTransTalkPendentes With {.Tipo = "Email"}).Single().Schedule.Value)
    End Sub

    Private Shared Function Exportacao(ParamArray cartas As String()) As PedidoExportacao
        Return New PedidoExportacao With {.Modelo = 1, .Empresa = "UPS", .Operador = "op", .CartasPorte = cartas.ToList()}
    End Function

    <Fact>
    Public Sub L34_RequestExportOfWaybills()
        Dim um = Exportacao("A1", "A2")
        PedidosExportacao.Inserir(um)
        PedidosExportacao.InserirPedidos(Exportacao("A3", "A4"))
        Dim lst = PedidosExportacao.getPedidosExportacaoPorExportar()
        Assert.Equal({"A1 A2", "A3", "A4"}, lst.Select(Function(p) String.Join(" ", p.CartasPorte)))
        Assert.Equal(um.Pedido, lst(0).Pedido)
    End Sub

    <Fact>
    Public Sub L35_RunExportRequestsAndHistory()
        Dim a = Exportacao("A1"), b = Exportacao("A2", "A3")
        PedidosExportacao.Inserir(a)
        PedidosExportacao.Inserir(b)
        a.Erros = "Código postal inválido"
        PedidosExportacao.registarPedidosExportacaoErros(a)
        Assert.Equal(a.Pedido, PedidosExportacao.getPedidosExportacaoPorExportar(True).Single().Pedido)
        PedidosExportacao.RegistarEnvio(a.Pedido)
        Assert.Empty(PedidosExportacao.getPedidosExportacaoPorExportar(True))
        PedidosExportacao.Separar(b.Pedido)
        Assert.Equal({"A2", "A3"}, PedidosExportacao.getPedidosExportacaoPorExportar().Select(Function(p) p.CartasPorte.Single()))
        PedidosExportacao.ExportacaoAutomatica("UPS")
        Assert.Empty(PedidosExportacao.getPedidosExportacaoPorExportar())
        Assert.Equal(3, PedidosExportacao.getPedidosExportacaoHistorico(Today).Count)
    End Sub

    Private Shared Function Reuniao(Comercial As Guid, Dia As Date) As Reuniao
        Return New Reuniao With {.Entidade = Guid.NewGuid(), .Comercial = Comercial, .Data = Dia, .Tipo = "Visita", .Metodo = "Presencial"}
    End Function

    <Fact>
    Public Sub L36_RecordSalesMeeting()
        Dim r = Reuniao(Guid.NewGuid(), Today.AddHours(10))
        Reunioes.Gravar(r)
        r.Observacoes = "Proposta enviada"
        Reunioes.Gravar(r)
        Assert.Equal("Proposta enviada", Reunioes.Ficha(r.ID).Observacoes)
        Reunioes.Eliminar(r.ID)
        Assert.Null(Reunioes.Ficha(r.ID))
    End Sub

    <Fact>
    Public Sub L37_LookUpMeetingTypesAndEntities()
        Sql("INSERT INTO ReunioesTipos (Tipo) VALUES ('Visita'), ('Follow-up'); INSERT INTO ReunioesMetodos (Metodo) VALUES ('Telefone'), ('Presencial')")
        Assert.Equal({"Follow-up", "Visita", "Presencial", "Telefone"}, Reunioes.TiposReuniao().Concat(Reunioes.MetodosReuniao()))
        Entidades.Gravar(New Entidade With {.Codigo = "E1", .Nome = "Prospecto Um", .Tipo = TiposEntidade.Prospecto, .Particular = False})
        Entidades.Gravar(New Entidade With {.Codigo = "E2", .Nome = "Cliente Dois", .Tipo = TiposEntidade.Cliente, .Particular = False})
        Assert.Equal("Prospecto Um", Reunioes.Ficha("E1").Nome)
        Assert.Equal("E2", Reunioes.Lista(TiposEntidade.Cliente).Single().Codigo)
        Assert.Equal(2, Reunioes.Lista(Nothing).Count)
    End Sub

    <Fact>
    Public Sub L38_ShowSalespersonMeetingCalendar()
        Dim comercial = Guid.NewGuid()
        For Each dia In {Today.AddHours(9), Today.AddHours(15), Today.AddDays(1), Today}
            Reunioes.Gravar(Reuniao(If(dia = Today, Guid.NewGuid(), comercial), dia))
        Next
        Assert.Equal({$"{Today:d}:2", $"{Today.AddDays(1):d}:1"}, Reunioes.getComercialDiasReuniao(comercial).Select(Function(d) $"{d.Dia:d}:{d.NReunioes}"))
        Assert.Equal(2, Reunioes.getComercialDiaReunioes(comercial, Today).Count)
    End Sub

    <Fact>
    Public Sub Rules_BoxesAndDispatchOrders()
        Dim erro = Assert.Throws(Of Exception)(Function() bllCaixas.Valida(New clsCaixa With {.Posicao_Logistica = New clsPosicao_Logistica})).Message
        Assert.True({"cliente", "localizador", "packinglist", "posição logistica"}.All(Function(t) erro.Contains(t)))
        Assert.Throws(Of Exception)(Sub() Guardar(Caixa("LOC1", "PL1", "B1", "A1"), Caixa("LOC1", "PL1", "B2", Nothing)))
        Assert.Empty(bllCaixas.Lista())

        Dim vazio As New clsPedido_Expedicao With {.Cliente = New clsUtilizadores, .LocalizadorNCaixas = New List(Of clsLocalizadorNCaixas) From {New clsLocalizadorNCaixas, New clsLocalizadorNCaixas}}
        Assert.Equal(4, Assert.Throws(Of Exception)(Sub() bllPedidos_Expedicao.Inserir(vazio)).Message.Split(vbCrLf, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.Contains("pelo menos 1 caixa", Assert.Throws(Of Exception)(Function() bllPedidos_Expedicao.Valida(New clsPedido_Expedicao With {.Morada = Morada()})).Message)
        Dim semPais As New clsPedido_Expedicao With {.Cliente = New clsUtilizadores With {.Username = "C1"}, .Morada = Morada(), .LocalizadorNCaixas = Loc("LOC1", 1)}
        semPais.Morada.Pais = ""
        Assert.Contains("país", Assert.Throws(Of Exception)(Sub() bllPedidos_Expedicao.Inserir(semPais)).Message)
        Assert.Empty(bllPedidos_Expedicao.Lista())
    End Sub

    <Fact>
    Public Sub Rules_PickupValidation()
        Assert.Equal("Recolha inválida.", Assert.Throws(Of Exception)(Function() Recolhas.Valida(Nothing)).Message)
        Dim r = Recolha(Dia:=-1)
        r.MoradaEntrega.Cidade = ""
        r.Volumes(0).Peso = 0
        Dim erro = Assert.Throws(Of Exception)(Sub() Recolhas.Inserir(r)).Message
        Assert.True({"anterior ao dia de hoje", "morada de entregua", "descrever a mercadoria"}.All(Function(t) erro.Contains(t)))
        Assert.DoesNotContain("morada de recolha", erro)
        Assert.Equal(0, Recolhas.NumeroRecolhasPendentes())
        Dim armazem = Recolha()
        armazem.Tipo = RecolhaTipos.Armazem
        armazem.MoradaEntrega = Nothing
        Assert.True(Recolhas.Valida(armazem))
        Assert.Equal(RecolhaEstados.Nova, armazem.Estado)
        armazem.MoradaRecolha = Nothing
        Assert.Contains("morada de recolha", Assert.Throws(Of Exception)(Function() Recolhas.Valida(armazem)).Message)
    End Sub

    <Fact>
    Public Sub Rules_VehicleRecords()
        Dim casos As New Dictionary(Of String, Action(Of Abastecimento)) From {
            {"Operador", Sub(x) x.Operador = ""}, {"Viatura", Sub(x) x.Viatura = Nothing}, {"Kms", Sub(x) x.KMs = 0}, {"Valor do", Sub(x) x.Valor = -1},
            {"Litros do", Sub(x) x.Litros = 0}, {"Valor AdBlue", Sub(x) x.ValorAdBlue = -0.5D}, {"Litros AdBlue", Sub(x) x.LitrosAdBlue = -1}, {"Posto", Sub(x) x.Posto = 0}}
        For Each caso In casos
            Dim mau = Abastecimento("AA-00-01")
            caso.Value.Invoke(mau)
            Assert.StartsWith(caso.Key, Assert.Throws(Of Exception)(Sub() Viaturas.RegistarAbastecimento(mau)).Message)
        Next
        Dim lote As New List(Of Abastecimento) From {Abastecimento("AA-00-01"), Abastecimento("AA-00-01")}
        lote(1).Posto = 0
        Assert.StartsWith("Posto", Assert.Throws(Of Exception)(Sub() Viaturas.RegistarAbastecimentos(lote)).Message)
        Viaturas.RegistarAbastecimento(Abastecimento("AA-00-01"))
        Assert.Single(Viaturas.ListaAbastecimentosViatura("AA-00-01", Today, Today))
        Assert.Throws(Of Exception)(Sub() Viaturas.RegistarAbastecimentos(New List(Of Abastecimento)))
        Assert.Throws(Of Exception)(Sub() Viaturas.RegistarUsoViaturas(New List(Of RegistoUsoViatura) From {New RegistoUsoViatura With {.Viatura = "AA-00-01", .Operador = "E1"}}))
        Assert.Empty(Viaturas.ListaRegistarUsoViatura("AA-00-01", Today, Today))
    End Sub

    <Fact>
    Public Sub Rules_ComplaintsExportsAndMeetings()
        Assert.Throws(Of Exception)(Function() Reclamacoes.Valida(Nothing))
        Assert.True(Reclamacoes.Valida(New Reclamacao))

        Dim erro = Assert.Throws(Of Exception)(Sub() PedidosExportacao.Inserir(New PedidoExportacao)).Message
        Assert.True({"modelo", "operador", "cartas de porte"}.All(Function(t) erro.Contains(t)))
        Assert.Contains("cartas de porte", Assert.Throws(Of Exception)(Sub() PedidosExportacao.InserirPedidos(Exportacao())).Message)
        Assert.Empty(PedidosExportacao.getPedidosExportacaoPorExportar())

        Assert.Equal("Registo Inválido", Assert.Throws(Of Exception)(Sub() Reunioes.Validar(Nothing)).Message)
        erro = Assert.Throws(Of Exception)(Sub() Reunioes.Gravar(New Reuniao)).Message
        Assert.True(erro.Contains("entidade") AndAlso erro.Contains("comercial"))
        Dim semComercial = Reuniao(Guid.NewGuid(), Today)
        semComercial.Comercial = Nothing
        Assert.DoesNotContain("entidade", Assert.Throws(Of Exception)(Sub() Reunioes.Gravar(semComercial)).Message)
        Assert.Null(Reunioes.Ficha(semComercial.ID))
    End Sub

End Class
