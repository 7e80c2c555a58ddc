''' <summary>
''' Runs each of the bllCartas_Porte follow-up and billing workflows against the database BaseDados
''' gives every test: billing, manual prices and extras, alerts, export, scans, package audits,
''' deliveries, COD, DAC, insurance, proofs of delivery, follow-up and complaints. Most tests start
''' with Preparar, which seeds the reference data and stores three waybills, then refer to them by
''' position (a, b, c) and compare lists of their numbers built by Numeros, so the expected order
''' matters as well as the content. Setup and checks that have no BLL call go through Sql. PDF
''' results are searched as plain text through Texto.
''' </summary>
Public Class CartasPorteSeguimentoTests
    Inherits BaseDados

    ''' <summary>
    ''' Series "A", two PT postcodes, service EXP of company TRANS (zone PT, insurance and DAC allowed), clients C1 (branch LIS)
    ''' and C2 (branch PRT); then three stored waybills: a and b of C1, c of C2, each with one package of barcode "P" + reference.
    ''' </summary>
    Private Function Preparar() As clsCartas_Porte()
        ' Series "A" is the Serie every later call passes alongside a waybill's numeric
        ' Carta_Porte, as in Anular, Ficha, AdicionarCartaPorteCOD and AnularExportacao.
        bllSeries.Inserir(New clsSeries With {.Serie = "A", .Descricao = "Cartas de porte"})
        For Each cp In {"1000-001", "4000-001"}
            ' Nova sends from 4000-001 to 1000-001, so both postcodes must exist before any
            ' waybill is stored.
            bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = cp, .Localidade = "Cidade"})
        Next
        ' The limits sit well above Nova's single package: 2 kg against Peso_Max 30, each side
        ' (0.5, 0.4, 0.3) under 2, and 0.5 × 0.4 × 0.3 = 0.06 against Volumetria_MAX 1. Cobranca
        ' is on because W25 and W27 add COD to these waybills.
        bllServicos.Inserir(New clsServicos With {.Servico = "EXP", .Empresa = "TRANS", .Empresa_Servico = "65", .ServicoInterno = "EXP", .Ativo = True,
            .Cobranca = True, .DAC = True, .Seguro = True, .N_Volumes_MAX = 5, .Conversao = 250, .Peso_Max = 30, .Volumetria_MAX = 1, .Largura_MAX = 2,
            .Comprimento_MAX = 2, .Altura_MAX = 2, .PerimetroFormulaCalculo = PerimetroFormulasCalculo.SomaArestas, .Perimetro = 3, .PerimetroMAX = 3,
            .Peso_Max_CP = 100, .Volumetria_Max_CP = 2})
        ' The zone lists PT, the country of both sender and recipient in Nova.
        bllServicos.GravarServicoZona(New ServicoZona With {.Servico = "EXP", .Zona = "PT", .Tipo = "Nacional",
            .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}}})
        ' Each entry is "username:branch". Later tests rely on the branches: W23 counts warehouse
        ' entries at LIS, where only C1's waybills a and b belong, and W27 filters COD by the
        ' current user's branch.
        For Each c In {"C1:LIS", "C2:PRT"}
            Dim partes = c.Split(":"c)
            bllUtilizadores.Inserir(New clsUtilizadores With {.Username = partes(0), .Nome = "Cliente " & partes(0), .Filial = partes(1), .Particular = False})
            bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = partes(0), .Servico = "EXP", .TaxaCombustivel = 5}, "op")
        Next
        ' The order fixes the indexes every test uses: cp(0) is reference a, cp(1) is b (both of
        ' C1), and cp(2) is c of C2.
        Return {Nova("C1", "a"), Nova("C1", "b"), Nova("C2", "c")}
    End Function

    Private Shared Function Nova(Cliente As String, Referencia As String) As clsCartas_Porte
        Dim umaCarta As New clsCartas_Porte With {.Cliente = Cliente, .Utilizador = Cliente, .Servico = "EXP", .Tipo_Pacote = "CX", .ReferenciaCliente = Referencia,
            .NomeRemetente = "Loja", .Morada1Remetente = "Rua 1", .CodigoPostalRemetente = "4000-001", .CidadeRemetente = "Porto", .PaisRemetente = "PT",
            .TelefoneRemetente = "220000000", .NomeDestinatario = "Ana " & Referencia, .Morada1Destinatario = "Rua 2", .CodigoPostalDestinatario = "1000-001",
            .CidadeDestinatario = "Lisboa", .PaisDestinatario = "PT", .TelefoneDestinatario = "210000000",
            .Seguro = True, .Valor_Mercadoria = 1000, .Tipo_Mercadoria_Seguro = "ELE", .Estado_Seguro = "0"}
        ' The barcode is "P" plus the reference, giving Pa, Pb and Pc, the codes W21 to W23 scan
        ' and audit.
        umaCarta.Pacotes.Add(New clsCP_Pacotes With {.Descricao = "Livros", .Peso = 2, .Altura = 0.5D, .Largura = 0.4D, .Comprimento = 0.3D, .BarCode = "P" & Referencia})
        ' Nova never sets CartaPorte, Carta_Porte or ID, yet the tests read all three from the
        ' returned object, so they depend on Inserir filling them in on this same instance. Seguro
        ' with Estado_Seguro "0" is why W29 finds all three pending.
        bllCartas_Porte.Inserir(umaCarta)
        Return umaCarta
    End Function

    ''' <summary>
    ''' Keeps the input order, so an Assert.Equal on two results also checks that the waybills come
    ''' back in the same order.
    ''' </summary>
    Private Shared Function Numeros(Cartas As IEnumerable(Of clsCartas_Porte)) As List(Of String)
        Return Cartas.Select(Function(c) c.CartaPorte).ToList()
    End Function

    <Fact>
    Public Sub W17_BillWaybillsAndPickups()
        Dim cp = Preparar()
        Recolhas.RegistarRecolha(New Recolha With {.ID = Guid.NewGuid(), .Numero = "R1", .Cliente = "C1", .RecolhaExt = "X1", .ServicoMarcado = "EXP",
                                                   .NCaixasMarcadas = 2, .DataRecolhaPedida = Today, .Operador = "op"})
        ' All three waybills were stored today, so the one-day range of today picks up each of
        ' them in insertion order.
        Assert.Equal(Numeros(cp), Numeros(bllCartas_Porte.Lista_Faturacao(Today, Today)))
        Assert.Equal(Numeros(cp), bllCartas_Porte.Cartas_Porte_Faturar(Today))
        Dim pickups = bllCartas_Porte.Lista_Faturacao_Recolhas(Today, Today)
        Assert.Equal("R1:C1:2", pickups.Select(Function(r) $"{r.CartaPorte}:{r.Cliente}:{r.Total_Pacotes}").Single())

        ' A waybill and a pickup line, both clsCartas_Porte, are billed in one call. The checks
        ' below expect both to leave their lists while b and c stay billable.
        bllCartas_Porte.RegistarFaturacao(New List(Of clsCartas_Porte) From {cp(0), pickups(0)})
        Assert.Equal(Numeros(cp.Skip(1)), Numeros(bllCartas_Porte.Lista_Faturacao(Numeros(cp))))
        Assert.Empty(bllCartas_Porte.Lista_Faturacao_Recolhas(New List(Of String) From {"R1"}))
        bllCartas_Porte.Anular(cp(2).Carta_Porte, "A", "C2", "op")
        Assert.Equal({cp(2).CartaPorte}, bllCartas_Porte.verCartasPorteAnulasFaturacao(Numeros(cp)))

        bllCartas_Porte.AlterarObservacoes(cp(0).CartaPorte, "Preço errado", True, False, "EXP", False, "op")
        bllCartas_Porte.AlterarSeguimentoObservacoes(cp(1).ID, "Peso errado", True, False, False, "op")
        Dim erros = bllCartas_Porte.ver_Cartas_Porte_Erro_Faturacao()
        Assert.Equal(Numeros(cp.Take(2)), erros.Select(Function(e) e.Numero))
        ' Verifying the first error, a's, is expected to leave only b's entry with its own note.
        bllCartas_Porte.Registar_Cartas_Porte_Erro_Faturacao_Verificado(erros(0))
        Assert.Equal("Peso errado", bllCartas_Porte.ver_Cartas_Porte_Erro_Faturacao().Single().Observacoes)
    End Sub

    <Fact>
    Public Sub W18_SetAManualPriceAndExtraCharges()
        Dim cp = Preparar()
        ' The waybill's ID is held as text and parsed here because the manual-price and extra
        ' calls take a Guid.
        Dim ID = Guid.Parse(cp(0).ID)
        bllCartas_Porte.RegistarPrecoManual(ID, 12.5D, 10, 1, "op")
        ' The Guid is interpolated into the SQL, so the match depends on the stored text having
        ' the same form as Guid.ToString().
        Assert.Equal(12.5, CDbl(Sql($"SELECT Valor FROM CP_PrecoManual WHERE CartaPorte = '{ID}'")))
        Dim umEmail As Guid = bllCartas_Porte.RegistarEmailAlteracaoPrecoManual(cp(0).CartaPorte, 12.5D, 10, 1, "Operador", Now)
        Assert.Equal(cp(0).CartaPorte, CStr(Sql($"SELECT CartaPorte FROM CP_EmailsPrecoManual WHERE ID = '{umEmail}'")))

        For Each e In {"PORT", "SAB"}
            bllCartas_Porte.InserirCartaorteCustoExtra(New CartaPorteExtra With {.CartaPorte = ID, .Extra = e, .Descricao = "Extra " & e, .Valor = 3}, "op")
        Next
        bllCartas_Porte.EliminarCartaPorteCustoExtra(New CartaPorteExtra With {.CartaPorte = ID, .Extra = "PORT", .Descricao = "Extra PORT"}, "op")
        bllCartas_Porte.RegistarExtras(ID, "COMB", "Combustível", 0, 0, "5")
        Assert.Equal("SAB COMB", CStr(Sql($"SELECT group_concat(Extra, ' ') FROM CP_Extras WHERE CartaPorte = '{ID}'")))
        ' The deletion is expected to leave a log line naming the removed extra and the operator
        ' passed in.
        Assert.Contains(bllCartas_Porte.getCartaPorteLogs(ID), Function(l) l.Descricao = "Custo extra PORT eliminado" AndAlso l.Operador = "op")

        Sql("INSERT INTO Extras (Extra, Descricao, Valor) VALUES ('SAB', 'Sábado', 5), ('PORT', 'Portagem', 2)")
        ' SAB is inserted before PORT, yet PORT is expected first, so getExtras is expected to
        ' sort by Extra.
        Assert.Equal({"PORT", "SAB"}, bllCartas_Porte.getExtras().Select(Function(e) e.Extra))
    End Sub

    <Fact>
    Public Sub W18_ManualPriceAndExtraChargeChecks()
        ' A fresh ID matching no stored waybill: the checks below concern argument validation
        ' only.
        Dim ID = Guid.NewGuid()
        Assert.Equal("Carta de porte inválida", Assert.Throws(Of Exception)(Sub() bllCartas_Porte.RegistarPrecoManual(Nothing, 1, 0, 0, "op")).Message)
        Assert.Equal("Valor inválido", Assert.Throws(Of Exception)(Sub() bllCartas_Porte.RegistarPrecoManual(ID, -1, 0, 0, "op")).Message)
        ' A zero value on an unknown waybill is expected not to throw, so the value check rejects
        ' only negatives.
        bllCartas_Porte.RegistarPrecoManual(ID, 0, 0, 0, "op")

        ' Erro runs the delete or the insert of the given extra and returns the message of the
        ' exception it must throw.
        Dim Erro = Function(umExtra As CartaPorteExtra, Eliminar As Boolean) Assert.Throws(Of Exception)(
            Sub() If Eliminar Then bllCartas_Porte.EliminarCartaPorteCustoExtra(umExtra, "op") Else bllCartas_Porte.InserirCartaorteCustoExtra(umExtra, "op")).Message
        ' Both the insert and the delete are expected to give the same message for each case. Each
        ' case leaves out one field of an otherwise valid extra: the whole extra, then CartaPorte,
        ' Extra and Descricao in turn.
        For Each Eliminar In {False, True}
            Assert.Equal("Extra valor inválido", Erro(Nothing, Eliminar))
            Assert.Equal("Carta de porte inválida", Erro(New CartaPorteExtra With {.Extra = "SAB", .Descricao = "d", .Valor = 1}, Eliminar))
            Assert.Equal("Extra valor inválido", Erro(New CartaPorteExtra With {.CartaPorte = ID, .Descricao = "d", .Valor = 1}, Eliminar))
            Assert.Equal("Descrição inválida", Erro(New CartaPorteExtra With {.CartaPorte = ID, .Extra = "SAB", .Valor = 1}, Eliminar))
        Next
        Assert.Equal("Valor inválido", Erro(New CartaPorteExtra With {.CartaPorte = ID, .Extra = "SAB", .Descricao = "d"}, False))
        bllCartas_Porte.EliminarCartaPorteCustoExtra(New CartaPorteExtra With {.CartaPorte = ID, .Extra = "SAB", .Descricao = "d"}, "op")
    End Sub

    <Fact>
    Public Sub W19_RaiseAndHandleBillingAlerts()
        Dim cp = Preparar()
        Sql("INSERT INTO AlertasFaturacao (Alerta, Descricao) VALUES (1, 'Peso'), (2, 'Morada')")
        Assert.Equal(2, bllCartas_Porte.getAlertasFaturacao().Count)
        ' Waybills a and b get alert 1 and c gets alert 2, with notes "Ver 0", "Ver 1" and "Ver
        ' 2", so the queue for alert 1 holds a and b only.
        For i = 0 To 2
            bllCartas_Porte.gravarAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = Guid.Parse(cp(i).ID), .Alerta = If(i < 2, 1, 2), .Operador = "op", .Observacoes = "Ver " & i})
        Next
        Dim porTratar = bllCartas_Porte.getAlertaPorTratar(1)
        Assert.Equal(Numeros(cp.Take(2)), porTratar.Select(Function(p) p.Numero))

        ' Handling an alert is expected to move it from the to-handle queue to the administration
        ' queue, keeping its note and carrying the operator set here.
        porTratar(0).Operador = "tratador"
        bllCartas_Porte.RegistarAlertaTratado(porTratar(0))
        Assert.Equal(cp(1).CartaPorte, bllCartas_Porte.getAlertaPorTratar(1).Single().Numero)
        Dim porAprovar = bllCartas_Porte.getAlertaPorAprovarAdministracao().Single()
        Assert.Equal({"tratador", "Ver 0"}, {porAprovar.Operador, porAprovar.Observacoes})
        porAprovar.OperadorAprovacao = "admin"
        ' Approval needs OperadorAprovacao set and is expected to empty the administration queue.
        bllCartas_Porte.RegistarAlertaAprovarAdministracao(porAprovar)
        Assert.Empty(bllCartas_Porte.getAlertaPorAprovarAdministracao())

        ' The delete identifies the alert by waybill and alert number only.
        bllCartas_Porte.EliminarCartaPorteAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = Guid.Parse(cp(2).ID), .Alerta = 2}, "op")
        Assert.Empty(bllCartas_Porte.getAlertaPorTratar(2))
    End Sub

    <Fact>
    Public Sub W19_AlertChecks()
        ' Erro runs the call, expects an Exception and returns its message. Each case below leaves
        ' out one required field.
        Dim Erro = Function(a As Action) Assert.Throws(Of Exception)(a).Message
        Dim ID = Guid.NewGuid()
        Assert.Equal("Alerta inválido", Erro(Sub() bllCartas_Porte.gravarAlerta(Nothing)))
        Assert.Equal("Carta de porte inválida", Erro(Sub() bllCartas_Porte.gravarAlerta(New CartaPorteAlertaFaturacao With {.Operador = "op", .Observacoes = "o"})))
        Assert.Equal("Operador inválido", Erro(Sub() bllCartas_Porte.gravarAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = ID, .Observacoes = "o"})))
        Assert.Equal("Descrição do alerta inválida", Erro(Sub() bllCartas_Porte.gravarAlerta(New CartaPorteAlertaFaturacao With {.CartaPorte = ID, .Operador = "op"})))
        Assert.Equal("Alerta inválido", Erro(Sub() bllCartas_Porte.EliminarCartaPorteAlerta(Nothing, "op")))
        Assert.Equal("Carta de porte inválida", Erro(Sub() bllCartas_Porte.EliminarCartaPorteAlerta(New CartaPorteAlertaFaturacao, "op")))
        Assert.Equal("Pedido inválido", Erro(Sub() bllCartas_Porte.RegistarAlertaTratado(Nothing)))
        Assert.Equal("Utilizador inválido", Erro(Sub() bllCartas_Porte.RegistarAlertaTratado(New PedidoAprovacaoAlerta With {.OperadorAprovacao = "admin"})))
        Assert.Equal("Pedido inválido", Erro(Sub() bllCartas_Porte.RegistarAlertaAprovarAdministracao(Nothing)))
        Assert.Equal("Administrador inválido", Erro(Sub() bllCartas_Porte.RegistarAlertaAprovarAdministracao(New PedidoAprovacaoAlerta With {.Operador = "op"})))
    End Sub

    <Fact>
    Public Sub W20_ExportWaybillsAndPickups()
        Dim cp = Preparar()
        ' Gives one "client:number,number" string per client with waybills to export for company
        ' TRANS and service EXP. After Preparar that is "C1:a,b" and "C2:c".
        Dim Exportar = Function() bllCartas_Porte.Ver_Cartas_Porte_Exportar("TRANS", New List(Of String) From {"EXP"}).
            Select(Function(c) c.Cliente & ":" & String.Join(",", Numeros(c.CartasPorte))).ToList()
        Assert.Equal({$"C1:{cp(0).CartaPorte},{cp(1).CartaPorte}", $"C2:{cp(2).CartaPorte}"}, Exportar())
        ' EXP was created under company TRANS, so asking for UPS with the same service is expected
        ' to find nothing.
        Assert.Empty(bllCartas_Porte.Ver_Cartas_Porte_Exportar("UPS", New List(Of String) From {"EXP"}))

        ' Exporting takes the waybills' IDs, not their numbers. With a and c exported, only C1
        ' with b is expected to remain.
        bllCartas_Porte.RegistarExportacao(New List(Of String) From {cp(0).ID, cp(2).ID})
        Assert.Equal({$"C1:{cp(1).CartaPorte}"}, Exportar())
        ' Cancelling a's export by series and number is expected to put it back ahead of b.
        bllCartas_Porte.AnularExportacao("A", cp(0).Carta_Porte, "op")
        Assert.Equal({$"C1:{cp(0).CartaPorte},{cp(1).CartaPorte}"}, Exportar())

        Sql($"UPDATE Cartas_Porte SET CartaPorteRecolha = 1 WHERE ID IN ('{cp(1).ID}', '{cp(2).ID}')")
        Assert.Equal(cp(1).CartaPorte, Recolhas.getRecolhasTransportaPorExportar().Single().CartaPorte)
        bllCartas_Porte.RegistarRecolhaExportacao(New List(Of String) From {cp(1).ID})
        Assert.Empty(Recolhas.getRecolhasTransportaPorExportar())
    End Sub

    <Fact>
    Public Sub W21_RecordAScanAndShowTheDaysPickupScans()
        Dim cp = Preparar()
        bllCartas_Porte.RegistarPicagem(cp(0).CartaPorte, "op1")
        bllCartas_Porte.RegistarPicagem("Pa", "op2")
        bllCartas_Porte.RegistarPicagem("Pc", "op1")
        bllCartas_Porte.RegistarPicagem("DESCONHECIDO", "op1")

        Dim registo = bllCartas_Porte.getCartasPorteRecolhidas(Today)
        Assert.Equal(Today, registo.Dia)
        Assert.Equal({cp(0).CartaPorte, cp(2).CartaPorte}, registo.CartasPorte.Select(Function(c) c.CartaPorte))
        Dim a = registo.CartasPorte(0)
        ' Both the number scan and the barcode scan count as volumes of a, each with the operator
        ' who scanned it.
        Assert.Equal({cp(0).CartaPorte & ":op1", "Pa:op2"}, a.Volumes.Select(Function(v) v.BarCode & ":" & v.Operador))
        Assert.Equal({"Aberta", "C1"}, {a.Estado, a.Cliente})
        ' The last scan of a, Pa, is expected to set DataFinal.
        Assert.True(a.DataInicial <= a.DataFinal AndAlso a.DataFinal = a.Volumes(1).Data)
        Assert.Empty(bllCartas_Porte.getCartasPorteRecolhidas(Today.AddDays(1)).CartasPorte)
    End Sub

    <Fact>
    Public Sub W22_RecordMeasuredPackageWeightsAndVolumes()
        Preparar()
        bllCartas_Porte.AuditarVolume(New AuditoriaVolume With {.BarCode = "Pa", .Peso = 2.5D, .Altura = 0.5D, .Largura = 0.4D, .Comprimento = 0.3D, .Operador = "op"})
        bllCartas_Porte.AuditarVolumes(New List(Of AuditoriaVolume) From {New AuditoriaVolume With {.BarCode = "Pb", .Peso = 1, .Operador = "op"},
                                                                         New AuditoriaVolume With {.BarCode = "Pc", .Peso = 4, .Operador = "op"}})
        Assert.Equal("Pa:2.5:0.4 Pb:1:0 Pc:4:0", CStr(Sql("SELECT group_concat(BarCode || ':' || Peso || ':' || Largura, ' ') FROM CP_AuditoriaVolumes")))
    End Sub

    <Fact>
    Public Sub W23_CheckWarehouseArrivalsAndWaybillsStillUnverified()
        Dim cp = Preparar()
        For Each p In {"Pa", "Pb", "Pc"}
            bllCartas_Porte.AuditarVolume(New AuditoriaVolume With {.BarCode = p, .Peso = 3, .Operador = "op"})
        Next
        ' Branch LIS is C1's, so a and b are expected and C2's c, at branch PRT, is not.
        Dim entradas = bllCartas_Porte.Ver_CP_Entrada_Armazem("LIS")
        Assert.Equal(Numeros(cp.Take(2)), entradas.Select(Function(e) e.CartaPorte))
        Assert.Equal("1:3", $"{entradas(0).Volumes}:{entradas(0).Peso}")

        Assert.Equal(Numeros(cp), Numeros(bllCartas_Porte.Lista_Em_Falta_Verificar(Today, Today, "TRANS")))
        ' Scanning Pa is expected to take a out of the unverified list. The call after it, with an
        ' empty company, is expected to apply no company filter and return b and c.
        bllCartas_Porte.RegistarPicagem("Pa", "op")
        Dim porVerificar = bllCartas_Porte.Lista_Em_Falta_Verificar(Today, Today, "")
        Assert.Equal(Numeros(cp.Skip(1)), Numeros(porVerificar))
        Assert.Equal("Pb", porVerificar(0).Pacotes.Single().BarCode)
        Assert.Empty(bllCartas_Porte.Lista_Em_Falta_Verificar(Today, Today, "UPS"))
        ' For TRANS, branch LIS and today, only C1 is expected, with a count of 1: b, now that a
        ' is verified.
        Dim clientes = bllCartas_Porte.Lista_Em_Falta_Verificar_2("TRANS", "LIS", Today)
        Assert.Equal("C1:1", clientes.Single().Cliente & ":" & clientes.Single().Numero)
    End Sub

    <Fact>
    Public Sub W24_RunACouriersDeliveryRound()
        Dim cp = Preparar()
        ' Entrega builds one delivery record for courier E1 at the current time, delivered or not.
        Dim Entrega = Function(c As clsCartas_Porte, Entregue As Boolean) New RegistoEntrega With {.CartaPorte = c.CartaPorte, .Estafeta = "E1", .Data = Now, .Entregue = Entregue}
        bllCartas_Porte.RegistarEntregas(New List(Of RegistoEntrega) From {Entrega(cp(0), False), Entrega(cp(1), False)})
        Assert.Contains(cp(1).CartaPorte, Texto(bllCartas_Porte.getEstafetaEntregas("E1")))

        bllCartas_Porte.RegistarEntregas(New List(Of RegistoEntrega) From {Entrega(cp(0), True)})
        Assert.Equal({False, True}, bllCartas_Porte.ListaEntregasEstafeta("E1", Today).OrderBy(Function(e) e.Entregue).Select(Function(e) e.Entregue))
        Assert.Equal("Entregue", bllCartas_Porte.Ficha(cp(0).Carta_Porte, "A").Estado)
        ' The open-deliveries sheet is expected to drop a, while the whole-day sheet on the next
        ' line still lists it.
        Assert.DoesNotContain(cp(0).CartaPorte, Texto(bllCartas_Porte.getEstafetaEntregas("E1")))
        Assert.Contains(cp(0).CartaPorte, Texto(bllCartas_Porte.getEstafetaEntregasTodasDia("E1", Today)))
        ' A day with no deliveries throws, and so does a courier with none recorded on the line
        ' after.
        Assert.Equal("Não existem entregas para o estafeta.", Assert.Throws(Of Exception)(Sub() bllCartas_Porte.getEstafetaEntregasTodasDia("E1", Today.AddDays(1))).Message)
        Assert.Throws(Of Exception)(Sub() bllCartas_Porte.getEstafetaEntregas("E2"))
    End Sub

    <Fact>
    Public Sub W25_ListACouriersCODCollectionsAndPrintTheGuide()
        Dim cp = Preparar()
        bllCartas_Porte.AdicionarCartaPorteCOD("A", cp(0).Carta_Porte, 25, "op")
        bllCartas_Porte.AdicionarCartaPorteCOD("A", cp(2).Carta_Porte, 30, "op")
        ' The index sends a and b to E1 and c to E2, all left undelivered. The COD list for E1
        ' then holds only a, since b has no COD.
        bllCartas_Porte.RegistarEntregas(cp.Select(Function(c, i) New RegistoEntrega With {.CartaPorte = c.CartaPorte, .Estafeta = If(i = 2, "E2", "E1"), .Data = Now}).ToList())

        Dim cods = bllCartas_Porte.ListaEntregasCOD("E1", Today)
        Assert.Equal($"{cp(0).CartaPorte}:C1:Loja:Ana a:25", cods.Select(Function(c) $"{c.CartaPorte}:{c.Cliente}:{c.NomeRemetente}:{c.NomeDestinatario}:{c.MontanteCOD}").Single())
        Assert.Equal({"E1", "E2"}, bllCartas_Porte.ListaEntregasCODTodos(Today).Select(Function(c) c.Estafeta))
        Assert.Contains("MontanteCOD: 25", Texto(bllCartas_Porte.GerarGuiaEntregasCOD("E1", Today)))
        Assert.Contains("MontanteCOD: 30", Texto(bllCartas_Porte.GerarGuiaEntregasCODTodos(Today)))
    End Sub

    <Fact>
    Public Sub W26_HandleWaybillsAwaitingCollectionAtAPickupPoint()
        Dim cp = Preparar()
        For Each c In cp.Take(2)
            ' a and b are put in the awaiting-collection state. c stays out, so the listing and
            ' the count on the lines below expect exactly two.
            bllCartas_Porte.AlterarEstado(c.Carta_Porte, "A", "Espera Levantamento", "Ponto de recolha", "op")
        Next
        Assert.Equal(Numeros(cp.Take(2)), bllCartas_Porte.Ver_CP_Espera_Levantamento("TRANS", "EXP").Select(Function(c) c.CartaPorte))
        Assert.Empty(bllCartas_Porte.Ver_CP_Espera_Levantamento("TRANS", "OUTRO"))
        Assert.Equal(2, bllCartas_Porte.Numero_CP_Espera_Guias())
        ' The guide is built from the two numbers and is expected to carry the recipient names
        ' "Ana a" and "Ana b" that Nova gave them.
        Dim guia = Texto(bllCartas_Porte.Carregar_Guia(Numeros(cp.Take(2))))
        Assert.Contains("Ana a", guia)
        Assert.Contains("Ana b", guia)
    End Sub

    <Fact>
    Public Sub W27_ManageCashOnDeliveryAndSettleItWithClients()
        Dim cp = Preparar()
        For Each c In cp
            bllCartas_Porte.AdicionarCartaPorteCOD("A", c.Carta_Porte, 10 * c.Carta_Porte, "op")
        Next
        bllUtilizadores.UtilizadorAtual = New clsUtilizadores With {.Username = "op", .Filial = "LIS"}
        Assert.Equal(2, bllCartas_Porte.getCartasPorteCOD().Rows.Count)
        bllUtilizadores.UtilizadorAtual.Filial = "sede"
        Assert.Equal(3, bllCartas_Porte.getCartasPorteCOD().Rows.Count)

        Dim abertas = bllCartas_Porte.Ver_Cartas_Portes_CODs_Abertas("TRANS")
        Assert.Equal({10D, 20D, 30D}, abertas.Select(Function(c) c.Valor))
        ' Sending a and b returns the send's identifier, which is then used to list exactly those
        ' two.
        Dim envio = bllCartas_Porte.Registar_Envio_Cartas_Portes_CODs(abertas.Take(2).ToList())
        Assert.Equal(Numeros(cp.Take(2)), bllCartas_Porte.Ver_Cartas_Portes_CODs_Cartas(envio).AsEnumerable().Select(Function(r) CStr(r("CartaPorte"))))
        Assert.Equal(cp(2).CartaPorte, bllCartas_Porte.Ver_Cartas_Portes_CODs_Abertas("").Single().CartaPorte)
        Assert.Equal(1, bllCartas_Porte.Ver_Cartas_Portes_CODs_Abertas_Exportar("TRANS").Rows.Count)

        ' a is re-valued to 15 and marked signed, so among the sent CODs only b still lacks a
        ' signature. c was never sent and is not in that list.
        bllCartas_Porte.Alterar_Carta_Porte_CODs(New clsCarta_Porte_CODs With {.Serie = "A", .Carta_Porte = cp(0).Carta_Porte, .Valor = 15, .Assinado = True})
        Assert.Equal(cp(1).CartaPorte, bllCartas_Porte.Ver_Cartas_Portes_CODs_Falta_Assinatura("TRANS").Single().CartaPorte)
        Assert.Equal(1, bllCartas_Porte.Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar("TRANS").Rows.Count)
        Assert.Equal(15D, bllCartas_Porte.Ficha(cp(0).Carta_Porte, "A").Valor)

        ' One e-mail for a and b is expected to store one row per waybill under the same ID, hence
        ' a count of 2.
        Dim email = bllCartas_Porte.RegistarEmailCartasPortesCODs(abertas.Take(2).ToList())
        Assert.Equal(2L, CLng(Sql($"SELECT COUNT(*) FROM CP_CODs_Emails WHERE ID = '{email}'")))
        ' Annulling c's COD, the last one open, is expected to empty the open list and clear
        ' Contra_Reembolso on its record.
        bllCartas_Porte.AnularCartaPorteCOD("A", cp(2).Carta_Porte, "op")
        Assert.Empty(bllCartas_Porte.Ver_Cartas_Portes_CODs_Abertas("TRANS"))
        Assert.False(bllCartas_Porte.Ficha(cp(2).Carta_Porte, "A").Contra_Reembolso)
    End Sub

    <Fact>
    Public Sub W28_ManageSignedDocumentReturnsAndSendThemToClients()
        Dim cp = Preparar()
        For Each c In cp
            bllCartas_Porte.AdicionarCartaPorteDAC("A", c.Carta_Porte, "op")
        Next
        bllCartas_Porte.AnularCartaPorteDAC("A", cp(2).Carta_Porte, "op")
        Dim abertas = bllCartas_Porte.Ver_Cartas_Portes_DACs_Abertas("TRANS")
        Assert.Equal(Numeros(cp.Take(2)), abertas.Select(Function(d) d.CartaPorte))
        Assert.Equal(2, bllCartas_Porte.Ver_Cartas_Portes_DACs_Abertas_Exportar("").Rows.Count)

        Dim envio = bllCartas_Porte.Registar_Envio_Cartas_Portes_DACs(abertas)
        Assert.Empty(bllCartas_Porte.Ver_Cartas_Portes_DACs_Abertas("TRANS"))
        Assert.Equal(2, bllCartas_Porte.Ver_Cartas_Portes_DACs_Cartas(envio).Rows.Count)
        bllCartas_Porte.Alterar_Carta_Porte_DACs(New clsCarta_Porte_DACs With {.Serie = "A", .Carta_Porte = cp(1).Carta_Porte, .Assinado = True, .URL = "http://dac/b"})
        Dim faltam = bllCartas_Porte.Ver_Cartas_Portes_DACs_Falta_Assinatura("TRANS")
        Assert.Equal(cp(0).CartaPorte, faltam.Single().CartaPorte)
        Assert.Equal(envio, faltam(0).Envio)
    End Sub

    <Fact>
    Public Sub W29_HandleShipmentInsurance()
        Dim cp = Preparar()
        Assert.Equal(Numeros(cp), bllCartas_Porte.ver_Cartas_Porte_Seguro_Pendente().Select(Function(s) s.CartaPorte))
        ' a is accepted at its declared 1000. b is accepted with a manual value of 500 and a
        ' charge of 20, so c alone stays pending.
        bllCartas_Porte.AceitarCartaPorteSeguro("1", "A", cp(0).Carta_Porte, "op", 1000, "ELE", "Telemóveis")
        bllCartas_Porte.AceitarCartaPorteSeguroValorManual("1", "A", cp(1).Carta_Porte, "op", 500, 20, "VID", "Copos")
        Assert.Equal(cp(2).CartaPorte, bllCartas_Porte.ver_Cartas_Porte_Seguro_Pendente().Single().CartaPorte)

        Dim seguros = bllCartas_Porte.Ver_Cartas_Porte_Seguro()
        ' The format "{0}" on a missing value prints nothing, so "1000::ELE" expects a to have no
        ' charge to the client, unlike b's 20.
        Assert.Equal({"1000::ELE", "500:20:VID"}, seguros.Select(Function(s) $"{s.ValorSeguro:0}:{s.ValorSeguroCobrar:0}:{s.Tipo_Mercadoria_Seguro}"))
        Assert.Equal("op", bllCartas_Porte.Ficha(cp(0).Carta_Porte, "A").Validacao_Seguro_Operador)
        ' Registering only a's insurance is expected to leave b alone in the list.
        bllCartas_Porte.Registar_Seguro(seguros.Take(1).ToList())
        Assert.Equal(cp(1).CartaPorte, bllCartas_Porte.Ver_Cartas_Porte_Seguro().Single().CartaPorte)

        ' The history filters by goods type (VID gives b only), an empty type takes both, and the
        ' next day finds none.
        Assert.Equal(cp(1).CartaPorte, bllCartas_Porte.ListaHistoricoSeguros("VID", Today, Today).Single().CartaPorte)
        Assert.Equal(2, bllCartas_Porte.ListaHistoricoSeguros("", Today, Today).Count)
        Assert.Empty(bllCartas_Porte.ListaHistoricoSeguros("", Today.AddDays(1), Today.AddDays(1)))
    End Sub

    <Fact>
    Public Sub W30_RecordAndManageProofsOfDelivery()
        Dim cp = Preparar()
        ' a gets the external company UPS and the external number 1Z9 that the proof below is
        ' matched on.
        bllCartas_Porte.Alterar_Carta_Porte_Empresa_Ext("A", cp(0).Carta_Porte, "UPS", "1Z9", "11")
        bllCartas_Porte.Registar_Provas_Entrega("ups", "1Z9", "http://pod/a")
        bllCartas_Porte.Registar_Provas_Entrega("ups", "1Z0", "http://pod/x")
        bllCartas_Porte.Registar_Provas_Entrega_Int("A", CStr(cp(1).Carta_Porte), "Ana", "http://pod/b")

        Dim pods = bllCartas_Porte.getPODsDigitais()
        Assert.Equal({$"{cp(0).CartaPorte}:http://pod/a:", $"{cp(1).CartaPorte}:http://pod/b:Ana"}, pods.Select(Function(p) $"{p.CartaPorte}:{p.URL}:{p.Assinatura}"))
        bllCartas_Porte.EliminarPODsDigitais(New List(Of Guid) From {pods(0).ID})
        Assert.Equal(cp(1).CartaPorte, bllCartas_Porte.getPODsDigitais().Single().CartaPorte)
    End Sub

    <Fact>
    Public Sub W31_FollowUpShipments()
        Dim cp = Preparar()
        bllCartas_Porte.Fechar_Dia("C1", "op")
        bllCartas_Porte.AlterarSeguimentoObservacoes(cp(1).ID, "Ligar ao cliente", False, True, True, "op")
        Dim Seguir = Function(Servico As String, Urgentes As Boolean) bllCartas_Porte.Ver_CP_Seguimentos(Servico, True, Today, Today, "TRANS", Urgentes, "", False).Select(Function(c) c.CartaPorte)
        Assert.Equal(Numeros(cp.Take(2)), Seguir("", False))
        Assert.Equal({cp(1).CartaPorte}, Seguir("EXP", True))
        Assert.Empty(Seguir("OUTRO", False))
        Assert.Equal("Ligar ao cliente", bllCartas_Porte.Ver_CP_Seguimentos("", False, Today, Today, "", True, "", False).Single().Observacoes)
        Assert.Equal(Numeros(cp.Take(2)), bllCartas_Porte.Ver_CP_Seguimentos_Cliente("C1", False, Today, Today).Select(Function(c) c.CartaPorte))
        Assert.Equal({cp(2).CartaPorte}, bllCartas_Porte.ListaAbertas().Select(Function(c) c.CartaPorte))

        ' A complaint on a is expected to make it the only waybill in the complained-about
        ' follow-up list.
        Reclamacoes.Gravar(New Reclamacao With {.ID = Guid.NewGuid(), .Carta_Porte = cp(0).CartaPorte, .Data = Now, .TipoId = "1", .Descricao = "Atraso", .Operador = "op"})
        Assert.Equal({cp(0).CartaPorte}, bllCartas_Porte.Ver_CP_SeguimentosReclamadas("", False, Today, Today, "TRANS").Select(Function(c) c.CartaPorte))
    End Sub

    <Fact>
    Public Sub W32_PrintAWaybillsComplaint()
        Dim cp = Preparar()
        Sql("INSERT INTO TiposReclamacao (Tipo, Descricao) VALUES (1, 'Atraso na entrega')")
        bllTipos_Pacote.Inserir(New clsTipos_Pacote With {.Pacote = "CX", .Descricao = "Caixa"})
        Reclamacoes.Gravar(New Reclamacao With {.ID = Guid.NewGuid(), .Carta_Porte = cp(0).CartaPorte, .Data = Now, .TipoId = "1", .TipoEmbalagemId = "CX",
                                                .Descricao = "Chegou tarde", .Operador = "op"})
        Dim pdf = Texto(bllCartas_Porte.ImprimirReclamacao(cp(0).CartaPorte))
        Assert.Contains("Reclamação " & cp(0).CartaPorte, pdf)
        Assert.Contains("Atraso na entrega", pdf)
        Assert.Contains("Caixa", pdf)
        ' b has no complaint and "X999" is no waybill, and both are expected to give Nothing
        ' instead of a PDF.
        Assert.Null(bllCartas_Porte.ImprimirReclamacao(cp(1).CartaPorte))
        Assert.Null(bllCartas_Porte.ImprimirReclamacao("X999"))
    End Sub

End Class
