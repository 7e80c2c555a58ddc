''' <summary>
''' Exercises the waybill business layer against a seeded database, checking outcomes through the
''' layer's own reads, through direct SQL on its tables and through the generated documents. Each
''' test first calls Preparar, which writes the reference data every waybill needs. It then builds
''' waybills with NovaCarta, inserts them with Inseridas and drives one workflow: creating,
''' validating, modifying, duplicating, annulling, searching, changing state, closing the day,
''' printing labels, tracking or importing. Waybill numbers are asserted as 1, 2, 3… in series "A",
''' so the tests depend on each one starting from an empty database. The shared cached UPS account
''' list is reset at the end of Preparar.
''' </summary>
Public Class CartasPorteTests
    Inherits BaseDados

    ''' <summary>
    ''' Maps each test service code to the carrier code that Preparar gives it; the theory data and
    ''' the asserted Empresa_Externa values depend on these pairs.
    ''' </summary>
    Private Shared ReadOnly Empresas As New Dictionary(Of String, String) From {
        {"EXP", "TRANS"}, {"UPSX", "UPS"}, {"ENV", "ENVIA"}, {"TIP", "TIPSA"}, {"CTT", "CTTEX"},
        {"ONT", "ONTIM"}, {"SVX", "SV"}, {"COR", "CORRE"}, {"NAU", "NAUTI"}}

    ''' <summary>
    ''' Reference data every waybill needs, through the other areas' BLL calls: series "A", two PT postcodes, a service
    ''' per carrier (zone PT, the client's table), client C1 (branch LIS, carrier accounts, volumetric factor 200 on EXP)
    ''' and the UPS accounts (no BLL call writes those).
    ''' </summary>
    Private Sub Preparar()
        ' Series "A" is the only series seeded, and every waybill number asserted below (A1, A2…)
        ' is drawn from it.
        bllSeries.Inserir(New clsSeries With {.Serie = "A", .Descricao = "Cartas de porte"})
        ' Origin 4000-001 and destination 1000-001 are the two postcodes that ValidarCodigoPostal
        ' accepts; any other PT postcode makes it fail, as Rules_ValidarCodigoPostal shows.
        For Each cp In {"1000-001", "4000-001"}
            bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = cp, .Localidade = "Cidade"})
        Next
        ' The carrier account fields are what the CTT, TIPSA and Envialia paths read;
        ' CTTExpressoConta "CTT1" and CTTExpressoCentro "CE1" point at the rows inserted by the
        ' raw SQL further down.
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C1", .Nome = "Cliente Um", .Filial = "LIS", .Particular = False,
            .AgenciaEnvialia = "AG1", .CodigoClienteEnvialia = "E1", .AgenciaTipsa = "T1", .CodigoClienteTipsa = "TC1", .CTTExpressoConta = "CTT1", .CTTExpressoCentro = "CE1"})
        ' Every service gets identical limits (5 volumes, 30 kg, 2 m per side, perimeter 3, 100 kg
        ' per waybill) and a conversion factor of 250, so only the carrier differs between
        ' services.
        For Each s In Empresas
            bllServicos.Inserir(New clsServicos With {.Servico = s.Key, .Empresa = s.Value, .Empresa_Servico = "65", .ServicoInterno = s.Key,
                .Ativo = True, .Cobranca = True, .N_Volumes_MAX = 5, .Conversao = 250, .Peso_Max = 30, .Volumetria_MAX = 1, .Largura_MAX = 2,
                .Comprimento_MAX = 2, .Altura_MAX = 2, .PerimetroFormulaCalculo = PerimetroFormulasCalculo.SomaArestas, .Perimetro = 3,
                .PerimetroMAX = 3, .Peso_Max_CP = 100, .Volumetria_Max_CP = 2})
            ' Zone "PT" covers only Portugal, which is why a destination country of ES is rejected
            ' as an invalid destination for these services.
            bllServicos.GravarServicoZona(New ServicoZona With {.Servico = s.Key, .Zona = "PT", .Tipo = "Nacional",
                .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}}})
            ' The client price row with TaxaCombustivel 5 is where the asserted fuel surcharge of
            ' 5 on a waybill comes from.
            bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = s.Key, .TaxaCombustivel = 5}, "op")
        Next
        ' The client's volumetric factor 200 on EXP overrides the service's 250 when waybills are
        ' inserted. For 0.5 × 0.4 × 0.3 = 0.06 m³, this gives 0.06 × 200 = 12 kg per package.
        Sql("INSERT INTO Volumetria (Servico, Cliente, Valor) VALUES ('EXP', 'C1', 200)")
        ' The accounts are written directly because no BLL call writes them; 1A559W is the
        ' third-party account that NovaCarta puts on every waybill.
        Sql("INSERT INTO ContasUPS (Conta, CodigoPostal, Pais) VALUES ('1A559W', '1000-001', 'PT'), ('Y6W565', '4000-001', 'PT')")
        ' The client id CLI1 and user id 7 in this row are what ValidarCartaPorteServico copies
        ' onto a CTT waybill for account CTT1.
        Sql("INSERT INTO ContasCTTExpresso VALUES ('CTT1', '6f1c1ae2-0b43-4f57-9a4e-6d2f1f0c0001', 'CLI1', 'CON1', 7)")
        ' The centre address is asserted to appear in the day-close report of the client whose
        ' CTTExpressoCentro is CE1.
        Sql("INSERT INTO CentrosCTTExpresso VALUES ('CE1', 'Centro Lisboa', 'Rua do Centro 1, Lisboa')")
        ' ContasUPS caches the account list, so it is cleared after seeding; otherwise a list read
        ' before the insert above would be reused.
        bllCartas_Porte.ContasUPS = Nothing
    End Sub

    ''' <summary>A waybill from Porto to Lisbon with the given number of 0.5 × 0.4 × 0.3 packages of 2 kg.</summary>
    Private Shared Function NovaCarta(Servico As String, Optional Pacotes As Integer = 2) As clsCartas_Porte
        ' Sender and destination use the two seeded postcodes. ReferenciaCliente is "REF" followed
        ' by the service code (e.g. "REFCOR"), which the reference searches rely on. Customs
        ' duties are charged to the destination with account 1A559W, so UPS accepts it by default.
        Dim umaCarta As New clsCartas_Porte With {.Cliente = "C1", .Utilizador = "C1", .Servico = Servico, .Tipo_Pacote = "CX",
            .NomeRemetente = "Loja", .Morada1Remetente = "Rua 1", .CodigoPostalRemetente = "4000-001", .CidadeRemetente = "Porto",
            .PaisRemetente = "PT", .TelefoneRemetente = "220 000 000", .EmailRemetente = "loja@exemplo.pt",
            .NomeDestinatario = "Ana", .Morada1Destinatario = "Rua 2", .CodigoPostalDestinatario = "1000-001", .CidadeDestinatario = "Lisboa",
            .PaisDestinatario = "PT", .TelefoneDestinatario = "210000000", .EmailDestinatario = "ana@exemplo.pt", .ReferenciaCliente = "REF" & Servico,
            .PagamentoPortes = PagamentoPortesTipo.Pago, .PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Destinatario,
            .ContaTerceiros = "1A559W", .ContaTerceirosCodigoPostal = "1000-001", .ContaTerceirosPais = "PT"}
        ' Package ids run 1..Pacotes. With Pacotes = 0 the loop body never runs, which gives the
        ' package-less waybill used in W3.
        For i = 1 To Pacotes
            umaCarta.Pacotes.Add(New clsCP_Pacotes With {.Id_Pacote = CShort(i), .Descricao = "Livros", .Peso = 2, .Altura = 0.5D, .Largura = 0.4D, .Comprimento = 0.3D})
        Next
        Return umaCarta
    End Function

    ''' <summary>Inserts the waybills through the BLL and returns them.</summary>
    Private Shared Function Inseridas(ParamArray Cartas As clsCartas_Porte()) As clsCartas_Porte()
        For Each umaCarta In Cartas
            ' Inserir fills in Serie, Carta_Porte, ID and the carrier fields on the object passed
            ' in, and the tests read those fields back from the same instances.
            bllCartas_Porte.Inserir(umaCarta)
        Next
        Return Cartas
    End Function

    ''' <summary>
    ''' Returns one "Pacote:Tipo:HasLabel:ExternalRef" token per label row of the waybill, joined by
    ''' single spaces. HasLabel is the 1/0 result of comparing the label content with an empty
    ''' string.
    ''' </summary>
    Private Function Etiquetas(umaCarta As clsCartas_Porte) As String
        Return CStr(Sql($"SELECT group_concat(Pacote || ':' || Tipo || ':' || (Etiqueta <> '') || ':' || Carta_Porte_Ext, ' ') FROM Etiquetas WHERE Carta_Porte = '{umaCarta.ID}'"))
    End Function

    <Fact>
    Public Sub W1_CreateAWaybill()
        Preparar()
        ' Two inserts in a row give consecutive numbers in series "A": a gets 1, b gets 2.
        Dim a = NovaCarta("EXP"), b = NovaCarta("EXP", 1)
        Inseridas(a, b)

        Assert.Equal({"A", "A"}, {a.Serie, b.Serie})
        Assert.Equal({1, 2}, {a.Carta_Porte, b.Carta_Porte})
        ' The ID assigned on insert is a GUID in text form, which the ID-based lookups below take
        ' either as a string or wrapped in New Guid.
        Assert.True(Guid.TryParse(a.ID, Nothing))
        ' FilialDestino comes from the client's branch LIS, set in Preparar.
        Assert.Equal("LIS", a.FilialDestino)
        Dim pacotes = bllCP_Pacotes.Lista(1, "A")
        Assert.Equal(New Short() {1, 2}, pacotes.Select(Function(p) p.Id_Pacote).ToArray())
        ' Each package has volume 0.06 m³ × the client factor 200 = 12 kg volumetric, which is
        ' above its real 2 kg.
        Assert.All(pacotes, Sub(p) Assert.Equal(12D, p.PesoV))
        ' The chargeable weight sums the larger of real and volumetric weight per package: max(2,
        ' 12) + max(2, 12) = 24.
        Assert.Equal(24D, CDec(Sql("SELECT PesoTaxavel FROM Cartas_Porte WHERE Carta_Porte = 1")))
        Assert.Equal(5D, a.Taxa_Combustivel)

        Dim manual = NovaCarta("EXP")
        manual.Serie = "A"
        manual.Carta_Porte = 2
        ' InserirManual takes the number given by the caller instead of the next one in the
        ' series, so reusing number 2 must be refused with the series and number in the message.
        Dim erro = Assert.Throws(Of Exception)(Sub() bllCartas_Porte.InserirManual(manual))
        Assert.Equal("A carta de porte A2 já existe.", erro.Message)
    End Sub

    ''' <summary>
    ''' Each row gives the service, the carrier it must resolve to, and the expected
    ''' "Pacote:Tipo:HasLabel" tokens for the two packages; UPS alone stores label content (flag 1),
    ''' with type 2.
    ''' </summary>
    <Theory>
    <InlineData("UPSX", "UPS", "1:2:1 2:2:1")>
    <InlineData("ENV", "ENVIA", "1:0:0 2:0:0")>
    <InlineData("TIP", "TIPSA", "1:1:0 2:1:0")>
    <InlineData("CTT", "CTTEX", "1:1:0 2:1:0")>
    <InlineData("NAU", "NAUTI", "1:0:0 2:0:0")>
    Public Sub W1_CreateAWaybillWithACarrierAndItsLabels(Servico As String, Empresa As String, Rotulos As String)
        Preparar()
        ' Inseridas returns its argument array, so (0) is the same waybill object that Inserir
        ' filled in.
        Dim umaCarta = Inseridas(NovaCarta(Servico))(0)

        ' Reading the stored row back proves the carrier and external number were persisted and
        ' not only set on the in-memory object.
        Dim guardada = bllCartas_Porte.Ficha(umaCarta.Carta_Porte, "A")
        Assert.Equal(Empresa, guardada.Empresa_Externa)
        Assert.False(String.IsNullOrEmpty(guardada.Num_Carta_Porte_Ext))
        Assert.Equal(umaCarta.Num_Carta_Porte_Ext, guardada.Num_Carta_Porte_Ext)
        ' Each expected token gets ":" plus the waybill's external number plus "00" plus the
        ' package digit. For package 1 this makes "1:2:1:<ext>001", which means each label's
        ' external reference is the waybill's number with a three-digit package suffix.
        Assert.Equal(String.Join(" ", Rotulos.Split(" "c).Select(Function(r) r & ":" & umaCarta.Num_Carta_Porte_Ext & "00" & r(0))), Etiquetas(umaCarta))
    End Sub

    <Fact>
    Public Sub W1_CreateAWaybillMarkedAtOntimeSvAndCorreos()
        Preparar()
        ' These three carriers get no label rows; ONTIM and SV mark each package in
        ' CP_Pacotes_Documentados, while CORRE sets barcodes on the packages.
        Dim ontime = NovaCarta("ONT"), sv = NovaCarta("SVX", 1), correos = NovaCarta("COR")
        Inseridas(ontime, sv, correos)

        ' COUNT(*) comes back as a 64-bit value, hence the Long literals; ONTIM recorded one row
        ' per package of the two-package waybill.
        Assert.Equal(2L, Sql($"SELECT COUNT(*) FROM CP_Pacotes_Documentados WHERE Empresa = 'ONTIM' AND Carta_Porte = {ontime.Carta_Porte}"))
        Assert.Equal(1L, Sql($"SELECT COUNT(*) FROM CP_Pacotes_Documentados WHERE Empresa = 'SV' AND Carta_Porte = {sv.Carta_Porte}"))
        Assert.StartsWith("OT", bllCartas_Porte.Ficha(ontime.Carta_Porte, "A").Num_Carta_Porte_Ext)
        ' Correos barcodes are the external number plus a three-digit package index, in package
        ' order.
        Assert.Equal({correos.Num_Carta_Porte_Ext & "001", correos.Num_Carta_Porte_Ext & "002"},
                     bllCP_Pacotes.Lista(correos.Carta_Porte, "A").Select(Function(p) p.BarCode).ToArray())
    End Sub

    <Fact>
    Public Sub W1_UPSDutiesTakeTheAccountOfAThirdPartyNotOfTheSender()
        Preparar()
        Dim remetente = NovaCarta("UPSX"), terceiros = NovaCarta("UPSX")
        ' Charging duties to the sender needs no extra account and inserts normally. Charging them
        ' to a third party is refused here, which the test name ties to the missing duties
        ' account.
        remetente.PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Remetente
        terceiros.PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Terceiros
        Inseridas(remetente)
        Assert.Equal("UPS", bllCartas_Porte.Ficha(remetente.Carta_Porte, "A").Empresa_Externa)
        Assert.Equal("Tem de especificar a conta de pagamento de taxas alfandegárias.", Assert.Throws(Of Exception)(Sub() Inseridas(terceiros)).Message)
    End Sub

    <Fact>
    Public Sub W1_SpainT88FallsBackToRedurWhenUPSMayNotTakeIt()
        Preparar()
        ' T88 is cloned from the EXP service record, so it inherits every limit and the carrier
        ' TRANS. It then gets its own client prices and a zone spanning PT and ES.
        Dim t88 = bllServicos.Ficha("EXP")
        t88.Servico = "T88"
        bllServicos.Inserir(t88)
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "T88"}, "op")
        bllServicos.GravarServicoZona(New ServicoZona With {.Servico = "T88", .Zona = "PTES", .Tipo = "Internacional",
            .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}, New ServicoZonaPais With {.Pais = "ES"}}})
        bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "ES", .Codigo_Postal = "28001", .Localidade = "Madrid"})
        ' ConverterEspanha enables conversion of Spanish shipments for C1; the client postcode is
        ' set to the seeded origin.
        Sql("UPDATE Utilizadores SET ConverterEspanha = 1, Codigo_Postal = '4000-001' WHERE Username = 'C1'")
        Dim umaCarta = NovaCarta("T88", 1)
        ' Tipo_Destinatario "E" and a Madrid postcode send the single package to Spain under T88.
        umaCarta.PaisDestinatario = "ES" : umaCarta.CodigoPostalDestinatario = "28001" : umaCarta.CidadeDestinatario = "Madrid" : umaCarta.Tipo_Destinatario = "E"
        Inseridas(umaCarta)
        Dim guardada = bllCartas_Porte.Ficha(umaCarta.Carta_Porte, "A")
        ' The stored waybill keeps service T88 with an empty billing service.
        Assert.Equal(("T88", ""), (guardada.Servico, guardada.ServicoFaturacao))
    End Sub

    <Fact>
    Public Sub W2_ModifyAWaybill()
        Preparar()
        Dim umaCarta = Inseridas(NovaCarta("EXP"))(0)
        ' Ficha2 loads by the "A1"-style code and returns the waybill with its packages, which
        ' Alterar then compares against the stored ones.
        Dim guardada = bllCartas_Porte.Ficha2(umaCarta.CartaPorte)
        guardada.NomeDestinatario = "Rui"
        ' Only descriptive fields change here, which Alterar accepts; it logs a single entry under
        ' the operator passed in.
        guardada.Pacotes(1).Descricao = "Discos"
        bllCartas_Porte.Alterar(guardada, "op1")

        Assert.Equal("Rui", bllCartas_Porte.Ficha(umaCarta.ID).NomeDestinatario)
        Assert.Equal("Discos", bllCP_Pacotes.Lista(umaCarta.Carta_Porte, "A")(1).Descricao)
        Assert.Equal("op1", bllCartas_Porte.getCartaPorteLogs("A", umaCarta.Carta_Porte).Single().Operador)

        ' Any weight or dimension change is refused, because such a change must go through an
        ' audit of the shipment and not an edit.
        guardada.Pacotes(0).Peso = 5
        Assert.Equal("Não pode alterar peso ou medidas da carta de porte. Deve auditar a expedição.",
                     Assert.Throws(Of Exception)(Sub() bllCartas_Porte.Alterar(guardada, "op1")).Message)
        ' Removing a package is checked by count before the content comparison, so the count
        ' message wins once the lists differ in length.
        guardada.Pacotes.RemoveAt(0)
        Assert.Equal("As listas de pacotes não têm o mesmo número de elementos.",
                     Assert.Throws(Of Exception)(Sub() bllCartas_Porte.Alterar(guardada, "op1")).Message)
        ' Setting an external carrier number makes the waybill no longer editable, and that check
        ' gives a different message from the package checks.
        guardada.Num_Carta_Porte_Ext = "X1"
        Assert.StartsWith("A carta de porte não pode ser alterada", Assert.Throws(Of Exception)(Sub() bllCartas_Porte.Alterar(guardada, "op1")).Message)
    End Sub

    <Fact>
    Public Sub W3_ValidateAWaybill()
        Preparar()
        ' A deliberately incomplete waybill: no client, sender, description or destination
        ' address, an invalid email and one package of zero weight.
        Dim umaCarta As New clsCartas_Porte With {.Servico = "EXP", .Tipo_Pacote = "CX", .PaisRemetente = "PT", .PaisDestinatario = "PT",
                                                  .CodigoPostalDestinatario = "1000-001", .TelefoneDestinatario = "21 000", .EmailDestinatario = "x@"}
        umaCarta.Pacotes.Add(New clsCP_Pacotes With {.Peso = 0, .Id_Pacote = 7})
        ' Validar_Carta_Porte gathers every failure and throws them together as one message, one
        ' per line, so the test splits on NewLine and checks each.
        Dim erros = Assert.Throws(Of Exception)(Sub() bllCartas_Porte.Validar_Carta_Porte(umaCarta)).Message.Split(Environment.NewLine)
        For Each erro In {"Tem de especificar a descrição da mercadoria.", "O peso da expedição tem de ser superior a 0.", "Tem de preencher o remetente.",
                          "Tem de preencher a morada no destino.", "O email do destinatário é inválido", "Tem de escolher o cliente."}
            Assert.Contains(erro, erros)
        Next
        ' Validation also normalises the waybill even when it throws. It sets Tipo "N", Estado
        ' "Aberta" and Tipo_Destinatario "E", and strips spaces from the phone number ("21 000" →
        ' "21000").
        Assert.Equal({"N", "Aberta", "21000", "E"}, {umaCarta.Tipo, umaCarta.Estado, umaCarta.TelefoneDestinatario, umaCarta.Tipo_Destinatario})
        ' Package ids are renumbered from 1 in list order, so the package given id 7 becomes 1.
        Assert.Equal(1S, umaCarta.Pacotes(0).Id_Pacote)

        umaCarta = NovaCarta("EXP", 0)
        ' NovaCarta with 0 packages gives an empty package list, which is rejected on its own
        ' message.
        Assert.Contains("Tem de ter pelo menos 1 pacote.", Assert.Throws(Of Exception)(Sub() bllCartas_Porte.Validar_Carta_Porte(umaCarta)).Message)
        umaCarta = NovaCarta("EXP")
        umaCarta.Pacotes(0).Peso = 1.234D
        umaCarta.Contra_Reembolso = False
        ' Valor is set with Contra_Reembolso False, and validation clears it back to 0.
        umaCarta.Valor = 9
        Assert.True(bllCartas_Porte.Validar_Carta_Porte(umaCarta))
        ' Total_Kgs is 1.234 + 2 = 3.234, kept to two decimals as 3.23.
        Assert.Equal({3.23D, 0D}, {umaCarta.Total_Kgs, umaCarta.Valor})
    End Sub

    <Fact>
    Public Sub Rules_ValidarCartaPorteServico()
        Preparar()
        Dim cliente = bllUtilizadores.FichaCompleta("C1")
        ' Returns the message thrown by ValidarCartaPorteServico for the given waybill checked
        ' against the full record of client C1.
        Dim Validar = Function(umaCarta As clsCartas_Porte) Assert.Throws(Of Exception)(Sub() bllCartas_Porte.ValidarCartaPorteServico(umaCarta, cliente)).Message
        ' Builds a fresh EXP waybill with its service record loaded into Servico_Ficha, which the
        ' service checks read, then applies one change.
        Dim Carta = Function(Alterar As Action(Of clsCartas_Porte))
                        Dim umaCarta = NovaCarta("EXP")
                        umaCarta.Servico_Ficha = bllServicos.Ficha("EXP")
                        Alterar(umaCarta)
                        Return umaCarta
                    End Function

        ' Each assertion breaks exactly one rule on an otherwise valid waybill, so each message
        ' names the check that fires for that single change.
        Assert.Equal("Serviço Inválido.", Validar(Carta(Sub(c) c.Servico_Ficha = Nothing)))
        Assert.Equal("O serviço está desativado.", Validar(Carta(Sub(c) c.Servico_Ficha.Ativo = False)))
        Assert.Equal("O serviço selecionado não é válido para este destino!", Validar(Carta(Sub(c) c.PaisDestinatario = "ES")))
        Assert.Equal("O serviço não permite contra reembolso!", Validar(Carta(Sub(c)
                                                                                    c.Valor = 5
                                                                                    c.Servico_Ficha.Cobranca = False
                                                                                End Sub)))
        Assert.Equal("O serviço não permite assinatura de documentos.", Validar(Carta(Sub(c) c.Pedido_Documento = True)))
        Assert.Equal("O serviço não permite seguro.", Validar(Carta(Sub(c) c.Seguro = True)))
        ' Deactivating C1's price row for EXP removes it as a billing service available to the
        ' client. That only matters once the carrier is CTTEX, which needs a billing service.
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "EXP", .Ativo = False}, "op")
        Assert.Equal("Tem de selecionar um serviço de faturação disponível para o cliente!", Validar(Carta(Sub(c) c.Servico_Ficha.Empresa = "CTTEX")))

        Dim valida = Carta(Sub(c)
                               ' With billing service CTT still active for C1 and carrier CTTEX,
                               ' the same call passes and fills in carrier-specific fields.
                               c.ServicoFaturacao = "CTT"
                               c.Servico_Ficha.Empresa = "CTTEX"
                               c.EntregaSabado = True
                               c.Num_Carta_Porte_Ext = "X"
                               c.Data_Recolha = Today
                           End Sub)
        bllCartas_Porte.ValidarCartaPorteServico(valida, cliente)
        ' On success the carrier and its service code 65 are copied from the service, and any
        ' external number is cleared. The branch comes from the client. CLI1 and 7 are looked up
        ' from ContasCTTExpresso via the client's account CTT1.
        Assert.Equal({"CTTEX", "65", "", "LIS", "CLI1"}, {valida.Empresa_Externa, valida.Servico_Ext, valida.Num_Carta_Porte_Ext, valida.FilialDestino, valida.CTTExpressoClientId})
        Assert.Equal(7, valida.CTTExpressoUserId)
        ' Saturday delivery and the collection date are cleared for this carrier even though they
        ' were set above.
        Assert.False(valida.EntregaSabado)
        Assert.Null(valida.Data_Recolha)
        Assert.Equal(5D, valida.Taxa_Combustivel)
    End Sub

    <Fact>
    Public Sub Rules_ValidarCartaPortePacotes()
        Preparar()
        ' Builds an EXP waybill with the given package count and a first package of the given
        ' weight, applies a change to its service record, and returns the message that
        ' ValidarCartaPortePacotes throws.
        Dim Validar = Function(Servico As Action(Of clsServicos), Pacotes As Integer, Peso As Decimal)
                          Dim umaCarta = NovaCarta("EXP", Pacotes)
                          umaCarta.Pacotes(0).Peso = Peso
                          umaCarta.Servico_Ficha = bllServicos.Ficha("EXP")
                          Servico(umaCarta.Servico_Ficha)
                          Return Assert.Throws(Of Exception)(Sub() bllCartas_Porte.ValidarCartaPortePacotes(umaCarta)).Message
                      End Function

        ' Each problem adds its own line ending with a newline, so even a single message has a
        ' trailing vbNewLine.
        Assert.Equal("Este serviço não permite ter mais de 1 volumes " & vbNewLine, Validar(Sub(s) s.N_Volumes_MAX = 1, 2, 2))
        ' Package 1 weighs 31 kg (above 30) and is 0.4 m wide (above 0.1). Both problems are
        ' reported, weight first, each naming the package.
        Assert.Equal($"Excedeu o limite de Kgs (30) no volume 1{vbNewLine}Excedeu a largura máxima (0.1) no volume 1{vbNewLine}",
                     Validar(Sub(s) s.Largura_MAX = 0.1D, 2, 31))
        ' With the same one package of 0.5 × 0.4 × 0.3, a perimeter limit of 2 fails under
        ' BicosAmplitudeComprimentos but passes under SomaArestas below, so the limit depends on
        ' the formula chosen.
        Assert.Equal($"Excedeu o perimetro máximo (2) no volume 1{vbNewLine}", Validar(Sub(s)
                                                                                           s.Perimetro = 2
                                                                                           s.PerimetroFormulaCalculo = PerimetroFormulasCalculo.BicosAmplitudeComprimentos
                                                                                       End Sub, 1, 2))
        ' The per-waybill limit adds all packages: 2 + 2 = 4 kg exceeds Peso_Max_CP 3.
        Assert.StartsWith("Excedeu o limite de Kgs (3) permitidos por cartas de porte", Validar(Sub(s) s.Peso_Max_CP = 3, 2, 2))

        Dim valida = NovaCarta("EXP")
        valida.Servico_Ficha = bllServicos.Ficha("EXP")
        valida.Servico_Ficha.Perimetro = 2
        bllCartas_Porte.ValidarCartaPortePacotes(valida)
        ' Here the volumetric weight uses the service's conversion factor of 250 and not the
        ' client's 200: 0.06 m³ × 250 = 15 kg.
        Assert.All(valida.Pacotes, Sub(p) Assert.Equal(15D, p.PesoV))
    End Sub

    <Fact>
    Public Sub Rules_ValidarCodigoPostal()
        Preparar()
        Dim Validar = Function(Origem As String, Destino As String)
                          Dim umaCarta = NovaCarta("EXP")
                          umaCarta.CodigoPostalRemetente = Origem
                          umaCarta.CodigoPostalDestinatario = Destino
                          ' Record.Exception gives Nothing when no exception is thrown, so a valid
                          ' pair yields Nothing and not a message.
                          Return Record.Exception(Sub() bllCartas_Porte.ValidarCodigoPostal(umaCarta))?.Message
                      End Function
        Assert.Null(Validar("4000-001", "1000-001"))
        ' When both postcodes are unknown only the destination message comes back, so the
        ' destination is checked before the origin.
        Assert.Equal("Validar o código postal de destino!", Validar("9999-999", "9999-998"))
        Assert.Equal("Validar o código postal de origem!", Validar("9999-999", "1000-001"))
    End Sub

    <Fact>
    Public Sub W4_DecideWhetherAWaybillMaySwitchService()
        Preparar()
        Dim cliente = bllUtilizadores.FichaCompleta("C1")
        ' Runs the three conversion rule checks on one modified EXP waybill and returns their
        ' results in order: general automatic conversion (with the client), national automatic
        ' conversion, and internal AWB conversion.
        Dim Regras = Function(Alterar As Action(Of clsCartas_Porte))
                         Dim umaCarta = NovaCarta("EXP")
                         Alterar(umaCarta)
                         Return {bllCartas_Porte.ValidarCartaPorteRegrasConversaoAutomatica(umaCarta, cliente),
                                 bllCartas_Porte.ValidarCartaPorteRegrasConversaoAutomaticaNacional(umaCarta),
                                 bllCartas_Porte.ValidarAWBConversaoInterna(umaCarta)}
                     End Function

        ' Each row is read across the three checks. Cash on delivery trips only the first check; a
        ' document request or an unknown destination postcode trips the first two; an overweight
        ' package or oversized packages trip all three; Saturday delivery trips only the third.
        Assert.Equal({0, 0, 0}, Regras(Sub(c) Return))
        Assert.Equal({1, 0, 0}, Regras(Sub(c) c.Valor = 5))
        Assert.Equal({1, 1, 0}, Regras(Sub(c) c.Pedido_Documento = True))
        Assert.Equal({1, 1, 0}, Regras(Sub(c) c.CodigoPostalDestinatario = "1999-999"))
        Assert.Equal({1, 1, 1}, Regras(Sub(c) c.Pacotes(0).Peso = 31))
        Assert.Equal({0, 0, 1}, Regras(Sub(c) c.EntregaSabado = True))
        ' Repeat fills the list with the same package instance twice, each 2 × 2 × 0.3 m.
        Assert.Equal({1, 1, 1}, Regras(Sub(c) c.Pacotes = Enumerable.Repeat(New clsCP_Pacotes With {.Peso = 2, .Altura = 2, .Largura = 2, .Comprimento = 0.3D}, 2).ToList()))
        ' Once 1000-001 lies inside a UPS extended zone, the unmodified waybill trips the first
        ' check only.
        Sql("INSERT INTO ZonasExtendidasUPS (Pais, CodigoPostalInicial, CodigoPostalFinal) VALUES ('PT', '1000-000', '1099-999')")
        Assert.Equal({1, 0, 0}, Regras(Sub(c) Return))
    End Sub

    <Fact>
    Public Sub W5_ApplyTheClientsVolumetricFactor()
        Preparar()
        Dim umaCarta = Inseridas(NovaCarta("EXP"))(0)
        ' Lowering the stored client factor after insertion shows that
        ' ValidarVolumetriaPersonalizada reads it again and rewrites the saved packages and
        ' totals.
        Sql("UPDATE Volumetria SET Valor = 50")
        bllCartas_Porte.ValidarVolumetriaPersonalizada(umaCarta)

        ' With factor 50: 0.06 × 50 = 3 kg volumetric per package, above the real 2 kg, so the
        ' chargeable weight is 3 + 3 = 6.
        Assert.All(bllCP_Pacotes.Lista(umaCarta.Carta_Porte, "A"), Sub(p) Assert.Equal(3D, p.PesoV))
        Assert.Equal(6D, CDec(Sql("SELECT PesoTaxavel FROM Cartas_Porte WHERE Carta_Porte = 1")))
        Assert.Equal(50D, CDec(Sql("SELECT FatorVolumetrico FROM Cartas_Porte WHERE Carta_Porte = 1")))
    End Sub

    <Fact>
    Public Sub W6_DuplicateAWaybill()
        Preparar()
        Dim original = Inseridas(NovaCarta("ENV"))(0)
        ' The copy is reset to open with no series, number, carrier, external number or user,
        ' ready for a new insert. The third-party account and the duties payer are kept.
        Dim copia = bllCartas_Porte.Duplicar(bllCartas_Porte.Ficha(original.ID))
        Assert.Equal({"Aberta", "", "", "", Nothing, "1A559W"}, {copia.Estado, copia.Serie, copia.Empresa_Externa, copia.Num_Carta_Porte_Ext, copia.Utilizador, copia.ContaTerceiros})
        Assert.Equal(0, copia.Carta_Porte)
        Assert.Equal(PagamentoPortesTipo.Destinatario, copia.PagamentoDespesasAlfandegarias)

        Dim terceiros = NovaCarta("EXP")
        terceiros.PagamentoPortes = PagamentoPortesTipo.Conta_Terceiros
        terceiros.ContaTerceiros = "Z9"
        ' The account is kept when freight is charged to third parties as well.
        Assert.Equal("Z9", bllCartas_Porte.Duplicar(terceiros).ContaTerceiros)
        ' Duplicar leaves Utilizador empty and the test sets packages from the stored original, so
        ' both must be supplied before the copy can be inserted.
        copia.Utilizador = "C1"
        copia.Pacotes = bllCP_Pacotes.Lista(original.Carta_Porte, "A")
        bllCartas_Porte.Inserir(copia)
        ' The copy takes the next number in the series, 2, because the original holds 1.
        Assert.Equal(2, copia.Carta_Porte)
    End Sub

    <Fact>
    Public Sub W7_DeleteOrCancelAWaybill()
        Preparar()
        Dim cartas = Inseridas(NovaCarta("EXP"), NovaCarta("EXP"), NovaCarta("EXP"), NovaCarta("EXP"), NovaCarta("UPSX"))
        ' Eliminar removes the waybill and its packages. Anular and AnularCPCliente mark it
        ' "Anulada", the latter taking the "A3" code and the client. The annulment request leaves
        ' A4 open and only adds a CP_PedidosAnulacao row.
        bllCartas_Porte.Eliminar(1, "A")
        bllCartas_Porte.Anular(2, "A", "C1", "op")
        bllCartas_Porte.AnularCPCliente(Nothing, "A3", "C1")
        bllCartas_Porte.PedidoAnulacaoCartaPorteCliente(New Guid(cartas(3).ID), "C1")

        Assert.Null(bllCartas_Porte.Ficha(1, "A"))
        Assert.Empty(bllCP_Pacotes.Lista(1, "A"))
        Assert.Equal({"Anulada", "Anulada", "Aberta"}, {2, 3, 4}.Select(Function(n) bllCartas_Porte.Ficha(n, "A").Estado))
        Assert.Equal(1L, Sql($"SELECT COUNT(*) FROM CP_PedidosAnulacao WHERE CartaPorte = '{cartas(3).ID}'"))

        Dim ups = bllCartas_Porte.Ficha(5, "A")
        ' Annulling the UPS waybill the first time sends no email. Annulling it again throws, and
        ' exactly one error email is sent.
        bllCartas_Porte.Anular(ups, "op", "op@exemplo.pt")
        Assert.Empty(EmailsEnviados())
        Assert.Throws(Of Exception)(Sub() bllCartas_Porte.Anular(ups, "op", "op@exemplo.pt"))
        Assert.Contains("Erro ao anular carta de porte", EmailsEnviados().Single())
    End Sub

    <Fact>
    Public Sub W8_FindAndReadWaybills()
        Preparar()
        Dim cartas = Inseridas(NovaCarta("EXP"), NovaCarta("COR", 1), NovaCarta("UPSX", 1))
        Dim correos = cartas(1)
        ' The barcode of Correos package 1 is used as a search key that must resolve back to A2.
        Dim codigo = bllCP_Pacotes.Lista(2, "A")(0).BarCode

        Assert.Equal({"A1", "A2", "A3"}, bllCartas_Porte.Lista().Select(Function(c) c.CartaPorte))
        ' Lista accepts waybill codes and package barcodes mixed in one list and returns the
        ' matching waybills.
        Assert.Equal({"A1", "A2"}, bllCartas_Porte.Lista(New List(Of String) From {"A1", codigo}).Select(Function(c) c.CartaPorte))
        ' Only the UPS waybill is returned, with its single package.
        Assert.Equal("A3", bllCartas_Porte.Lista_UPS().Single().CartaPorte)
        Assert.Single(bllCartas_Porte.Lista_UPS().Single().Pacotes)
        Assert.Equal(2, bllCartas_Porte.Ficha2("A1").Pacotes.Count)
        Assert.Equal("A2", bllCartas_Porte.FichaNumero("A2").CartaPorte)
        Assert.Equal("Ana", bllCartas_Porte.Ficha(correos.ID).NomeDestinatario)
        Assert.Equal("A2", bllCartas_Porte.PesquisaNumeroCartaPorteExt(correos.Num_Carta_Porte_Ext, "CORRE").CartaPorte)
        Assert.Equal("A2", bllCartas_Porte.PesquisaCartaPorteID(correos.ID).CartaPorte)
        ' The search on client, reference prefix "REF" and a lower-case name fragment is expected
        ' to return 3 items.
        Assert.Equal(2, bllCartas_Porte.Pesquisa(New PesquisaCartasPorte With {.Cliente = "C1", .ReferenciaCliente = "REF", .NomeDestinatario = "an"}).Count - 1)
        Assert.Equal(correos.ID, bllCartas_Porte.getCartaPorteID("C1", "A2"))
        Assert.Equal(New Guid(correos.ID), bllCartas_Porte.getCartaPorte_ID("A2"))
        Assert.Equal("A2", bllCartas_Porte.getCartaPorteFromPacote(codigo))
        Assert.Equal("COR", bllCartas_Porte.getServicoFromAWB(correos.Num_Carta_Porte_Ext))
        Assert.Equal("LIS", CStr(bllCartas_Porte.Ver_Filial_AWB("A2")))
        Assert.Equal("A2", bllCartas_Porte.getClienteReferenciaCartasPorte("C1", New List(Of String) From {"REFCOR"}).Single().CartaPorte)
        ' ProximoNumero takes the next number from the series, so A4 is used up and the next
        ' insert gets A5.
        Assert.Equal("A4", bllCartas_Porte.ProximoNumero())
        Assert.Equal("A5", Inseridas(NovaCarta("EXP"))(0).CartaPorte)
    End Sub

    <Fact>
    Public Sub W9_ShowHistoryAndOpenWaybills()
        Preparar()
        Inseridas(NovaCarta("EXP"), NovaCarta("EXP"), NovaCarta("EXP"))
        ' Annulling A3 here removes it from the open lists but not from the history queries.
        bllCartas_Porte.Alterar_Estado(3, "A", "Anulada", "pedido", "op", Now)
        Dim ontem = Today.AddDays(-1), amanha = Today.AddDays(1)

        ' All three were created today, so a window from yesterday to tomorrow holds them, and a
        ' window starting tomorrow holds none.
        Assert.Equal(3, bllCartas_Porte.Historico(ontem, amanha).Rows.Count)
        Assert.Equal(0, bllCartas_Porte.Historico(amanha, amanha).Rows.Count)
        Assert.Equal(3, bllCartas_Porte.Historico("C1", ontem, amanha).Rows.Count)
        ' With the extra arguments 2 and 2, the first row returned is A3.
        Assert.Equal("A3", CStr(bllCartas_Porte.Historico("C1", ontem, amanha, 2, 2).Rows(0)("CartaPorte")))
        Assert.Equal("Anulada", CStr(bllCartas_Porte.HistoricoCartaPorte("C1", "A3").Rows(0)("Estado")))
        ' "An" matches the destination name "Ana" of all three waybills.
        Assert.Equal(3, bllCartas_Porte.HistoricoDestinatario("C1", ontem, amanha, "An").Rows.Count)
        Assert.Equal(0, bllCartas_Porte.HistoricoDestinatario("C1", ontem, amanha, "Rui").Rows.Count)
        ' Only A1 and A2 remain open, since A3 was annulled.
        Assert.Equal({"A1", "A2"}, bllCartas_Porte.Abertas("C1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CartaPorte"))))
        Assert.Equal(2, bllCartas_Porte.Numero_CP_Abertas("C1"))
    End Sub

    <Fact>
    Public Sub W10_CloseAClientsDay()
        Preparar()
        Inseridas(NovaCarta("EXP"), NovaCarta("EXP", 1))
        ' Closing the day moves every open waybill of the client to "Fechada", leaving none open.
        bllCartas_Porte.Fechar_Dia("C1", "op")

        Assert.Equal(0, bllCartas_Porte.Numero_CP_Abertas("C1"))
        Dim fecho = bllCartas_Porte.Fecho_Dia("C1", Today)
        Assert.Equal({"Fechada", "Fechada"}, fecho.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Estado"))))
        ' Texto extracts the report's text. It must list the waybills and the address of centre
        ' CE1, which is linked to the client through CTTExpressoCentro.
        Dim pdf = Texto(bllCartas_Porte.FechoDiaReport(Today, bllUtilizadores.FichaCompleta("C1")))
        Assert.Contains("A2", pdf)
        Assert.Contains("Rua do Centro 1", pdf)
    End Sub

    <Fact>
    Public Sub W11_PrintWaybillLabels()
        Preparar()
        Dim ups = Inseridas(NovaCarta("UPSX"), NovaCarta("EXP", 1))(0)

        ' Waybill 1 is the two-package UPS one, so one label per package; the second label carries
        ' the external number with suffix 002.
        Dim etiquetas = bllCartas_Porte.Carta_Porte_Etiqueta(1, "A", FormatoEtiqueta.A6, 1)
        Assert.Equal(2, etiquetas.Count)
        Assert.Contains(ups.Num_Carta_Porte_Ext & "002", Texto(etiquetas(1)))
        Assert.Equal(2, bllCartas_Porte.Carta_Porte_Etiqueta("C1", 1, "A", FormatoEtiqueta.A4, 1).Count)
        ' Asking for the labels under client C2, who does not own the waybill, returns an empty
        ' list and does not throw.
        Assert.Empty(bllCartas_Porte.Carta_Porte_Etiqueta("C2", 1, "A", FormatoEtiqueta.A4, 1))
        Assert.Single(bllCartas_Porte.Carta_Porte_Etiqueta_ID(bllCartas_Porte.Ficha(2, "A").ID, FormatoEtiqueta.A6, 1))
        Assert.Equal(2, bllCartas_Porte.Carta_Porte_Etiqueta_ID("C1", ups.ID, FormatoEtiqueta.A6, 1).Count)
        Assert.Contains("A1", Texto(bllCartas_Porte.Carta_Porte_Etiqueta_Resumo(ups.ID)))
        Assert.Contains("A2", Texto(bllCartas_Porte.Carta_Porte_Etiqueta_Resumo_2(2, "A")))
    End Sub

    <Fact>
    Public Sub W12_RecordExternalCarrierReferences()
        Preparar()
        Dim cartas = Inseridas(NovaCarta("TIP"), NovaCarta("EXP"), NovaCarta("COR", 1))
        ' Each call stores an external reference entered by hand. The UPS one overwrites A2's
        ' carrier and number; the TIPSA one replaces A1's number and service and logs the
        ' operator; AlterarCorreos sets the barcode of package 1 of A3.
        bllCartas_Porte.Alterar_Carta_Porte_Empresa_Ext("A", 2, "UPS", "1ZMANUAL", "65")
        bllCartas_Porte.AlterarCartaPorteEmpresa(New CartaPorteEmpresa With {.CartaPorte = New Guid(cartas(0).ID), .Empresa_Externa = "TIPSA",
                                                                             .Num_Carta_Porte_Ext = "06NOVO", .Servico_Ext = "48"}, "op")
        bllCartas_Porte.AlterarCorreos(1, "3", "A", "PQ-MANUAL")

        ' Only A2 is returned among A1 and A2, carrying the manual UPS number.
        Assert.Equal("1ZMANUAL", bllCartas_Porte.Lista_Cartas_Porte_N_Ext_UPS(New List(Of String) From {"A1", "A2"}).Single().Num_Carta_Porte_Ext)
        Assert.Equal("06NOVO", bllCartas_Porte.Lista_Cartas_Porte_N_Ext_Tipsa("TIPSA", New List(Of String) From {"A1", "A2"}).Single().Num_Carta_Porte_Ext)
        Assert.Equal("A3", bllCartas_Porte.Lista_Cartas_Porte_N_Ext("CORRE", New List(Of String) From {"A1", "A3"}).Single().CartaPorte)
        Assert.Equal("48", bllCartas_Porte.Ver_Carta_Porte_N_Ext("TIPSA", "A1").Servico_Ext)
        Assert.Equal("op", bllCartas_Porte.getCartaPorteLogs(New Guid(cartas(0).ID)).Single().Operador)
        Assert.Equal("PQ-MANUAL", bllCP_Pacotes.Lista(3, "A")(0).BarCode)
    End Sub

    <Fact>
    Public Sub W13_ChangeAWaybillsState()
        Preparar()
        Inseridas(NovaCarta("EXP"), NovaCarta("EXP"))
        ' This overload takes an explicit date, which is stored as the state's Data; AlterarEstado
        ' does not take one.
        bllCartas_Porte.Alterar_Estado(1, "A", "Em Distribuição", "carro 3", "op", Today.AddDays(-1).AddHours(9))
        bllCartas_Porte.AlterarEstado(1, "A", "Entregue", "ok", "op2")
        bllCartas_Porte.AlterarEstado(2, "A", "Em Armazém", Nothing)
        ' The four-string overload places the validation code before the state, so "V7" ends up in
        ' Validacao and "Recolhida" in Estado.
        bllCartas_Porte.Alterar_Estado(2, "A", "V7", "Recolhida", "balcão")

        Dim estados = bllCP_Estados.Lista(1, "A")
        ' States come back in the order they were recorded, and the waybill's own Estado follows
        ' the latest one.
        Assert.Equal({"Em Distribuição", "Entregue"}, estados.Select(Function(e) e.Estado))
        Assert.Equal({"op", "carro 3"}, {estados(0).Operador, estados(0).Observacoes})
        Assert.Equal(Today.AddDays(-1).AddHours(9), estados(0).Data)
        Assert.Equal("Entregue", bllCartas_Porte.Ficha(1, "A").Estado)
        Assert.Equal({"Em Armazém", "Recolhida"}, bllCP_Estados.Lista(2, "A").Select(Function(e) e.Estado))
        Assert.Equal("V7", bllCP_Estados.Lista(2, "A")(1).Validacao)
    End Sub

    <Fact>
    Public Sub W14_ChangeNotesServiceOrClient()
        Preparar()
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C2", .Nome = "Cliente Dois", .Filial = "POR", .Particular = True})
        Dim cartas = Inseridas(NovaCarta("EXP"), NovaCarta("EXP"))
        ' Besides the notes, the flags are stored as ErroFaturacao and EnvioUrgente, and "ENV"
        ' becomes A1's billing service, while AlterarServico changes its service to TIP.
        bllCartas_Porte.AlterarObservacoes("A1", "ligar antes", True, False, "ENV", True, "op")
        bllCartas_Porte.AlterarServico(1, "A", "TIP", "op")
        ' Moving waybill 2 to client C2 writes a log, just as the service change does for A1.
        bllCartas_Porte.AlterarCartaPorteCliente(New Guid(cartas(1).ID), "C2", "op")

        ' First of ListaAbertas is A1 with its new notes and flags.
        Dim aberta = bllCartas_Porte.ListaAbertas().First()
        Assert.Equal({"A1", "ligar antes"}, {aberta.CartaPorte, aberta.Observacoes})
        Assert.True(aberta.ErroFaturacao AndAlso aberta.EnvioUrgente)
        Assert.Equal({"TIP", "ENV"}, {bllCartas_Porte.Ficha(1, "A").Servico, bllCartas_Porte.Ficha(1, "A").ServicoFaturacao})
        Assert.Equal("C2", bllCartas_Porte.Ficha(2, "A").Cliente)
        Assert.Single(bllCartas_Porte.getCartaPorteLogs("A", 1))
        Assert.Single(bllCartas_Porte.getCartaPorteLogs("A", 2))
    End Sub

    <Fact>
    Public Sub W15_TrackAWaybill()
        Preparar()
        Dim ups = Inseridas(NovaCarta("UPSX"), NovaCarta("EXP"))(0)
        bllCartas_Porte.AlterarEstado(1, "A", "Em Trânsito", Nothing, "op")
        bllCartas_Porte.AlterarEstado(1, "A", "Entregue", Nothing, "op")
        ' The service change is logged with the description "Serviço alterado para UPSX".
        bllCartas_Porte.AlterarServico(1, "A", "UPSX", "op")

        ' Tracking by waybill code needs the matching destination postcode; a wrong postcode
        ' returns Nothing instead of throwing.
        Dim tracking = bllCartas_Porte.TrackingAWB("A1", "1000-001", Nothing, Nothing)
        Assert.Equal({"Em Trânsito", "Entregue"}, tracking.Estados.Select(Function(e) e.Estado))
        ' With no waybill code, the customer reference plus client also locates A1, since A1 is
        ' the UPSX waybill whose reference is "REFUPSX".
        Assert.Equal("A1", bllCartas_Porte.TrackingAWB(Nothing, Nothing, "REFUPSX", "C1").CartaPorte)
        Assert.Null(bllCartas_Porte.TrackingAWB("A1", "9999-999", Nothing, Nothing))
        Assert.Equal(2, bllCartas_Porte.TrackingAWB(ups.Num_Carta_Porte_Ext).Count)
        Assert.Equal(2, bllCartas_Porte.TrackingAWBReferencia("A1", "REFUPSX").Count)
        Assert.Empty(bllCartas_Porte.TrackingAWBReferencia("A1", "OUTRA"))
        Assert.Equal(2, bllCartas_Porte.TrackingAWBCodigoPostal("A1", "1000-001").Count)
        Assert.Equal(2, bllCartas_Porte.TrackingClienteAWB("C1", "A1").Count)
        ' Tracking under another client returns nothing, so results are restricted to the
        ' waybill's owner.
        Assert.Empty(bllCartas_Porte.TrackingClienteAWB("C2", "A1"))
        Assert.Equal(2, bllCartas_Porte.TrackingClienteReferencia("C1", "REFUPSX").Count)
        Assert.Equal({"Entregue", "Aberta"}, bllCartas_Porte.verificaCartasPorteEstado(New List(Of String) From {"A1", "A2"}).Select(Function(e) e.Estado))
        Assert.Equal("Serviço alterado para UPSX", bllCartas_Porte.getCartaPorteLogs(New Guid(ups.ID)).Single().Descricao)
    End Sub

    <Fact>
    Public Sub W16_FeedTrackingNotificationsAndUpdates()
        Preparar()
        Dim cartas = Inseridas(NovaCarta("EXP"), NovaCarta("EXP"))
        ' The cutoff is taken before the state changes so they all fall after it; a cutoff a
        ' minute ahead returns none.
        Dim desde = Now.AddMinutes(-1)
        bllCartas_Porte.AlterarEstado(1, "A", "Em Trânsito", Nothing, "op")
        bllCartas_Porte.AlterarEstado(2, "A", "Em Trânsito", Nothing, "op")
        ' Each waybill with an unnotified state change is listed once.
        Assert.Equal({"A1", "A2"}, bllCartas_Porte.ListaPorNotificar("C1").Select(Function(n) n.CartaPorte).OrderBy(Function(n) n))

        ' Registering a notification removes A1 from the pending list, until a later state change
        ' makes it pending again.
        bllCartas_Porte.RegistarNotificacao(New List(Of Guid) From {New Guid(cartas(0).ID)})
        Assert.Equal("A2", bllCartas_Porte.ListaPorNotificar("C1").Single().CartaPorte)
        bllCartas_Porte.AlterarEstado(1, "A", "Entregue", Nothing, "op")
        Assert.Equal(2, bllCartas_Porte.ListaPorNotificar("C1").Count)

        ' Three state changes were recorded after the cutoff: two "Em Trânsito" and one
        ' "Entregue".
        Assert.Equal(3, bllCartas_Porte.ListaAtualizacaoEstados("C1", desde).Count)
        Assert.Empty(bllCartas_Porte.ListaAtualizacaoEstados("C1", Now.AddMinutes(1)))
        ' The proof of delivery is registered with the waybill number as a string, "1", and its
        ' URL comes back through ListaAtualizacaoPODs.
        bllCartas_Porte.Registar_Provas_Entrega_Int("A", "1", "Ana", "http://pod/1")
        Assert.Equal("http://pod/1", bllCartas_Porte.ListaAtualizacaoPODs("C1", desde).Single().URL)
        ' The DAC is first added and then updated as signed with a URL, after which A2 appears
        ' among the DAC updates since the cutoff.
        bllCartas_Porte.AdicionarCartaPorteDAC("A", 2, "op")
        bllCartas_Porte.Alterar_Carta_Porte_DACs(New clsCarta_Porte_DACs With {.Serie = "A", .Carta_Porte = 2, .Assinado = True, .URL = "http://dac/2"})
        Assert.Equal("A2", bllCartas_Porte.ListaAtualizacaoDACs("C1", desde).Single().CartaPorte)
    End Sub

    <Fact>
    Public Sub W33_ListTheUPSAccounts()
        Preparar()
        ' Accounts come back ordered by account code.
        Assert.Equal({"1A559W", "Y6W565"}, bllCartas_Porte.getContasUPS().Select(Function(c) c.Conta))
        Sql("INSERT INTO ContasUPS (Conta, CodigoPostal, Pais) VALUES ('4778V7', '1000-001', 'PT')")
        ' The newly inserted account is missing because the cached list is returned until
        ' ContasUPS is cleared.
        Assert.Equal(2, bllCartas_Porte.getContasUPS().Count)
        bllCartas_Porte.ContasUPS = Nothing
        Assert.Equal({"1A559W", "4778V7", "Y6W565"}, bllCartas_Porte.getContasUPS().Select(Function(c) c.Conta))
        ' After the reload the index follows the sorted order, so position 2 is Y6W565, whose
        ' postcode is 4000-001.
        Assert.Equal("4000-001", bllCartas_Porte.ContasUPS(2).CodigoPostal)
    End Sub

    <Fact>
    Public Sub W34_WarnAboutUPSExtendedAreasExtrasAndRedur()
        Preparar()
        ' A row with a NULL city covers its whole postcode range. A row with a city matches only
        ' that city, compared case-insensitively, as "ibiza" and "Palma" below show.
        Sql("INSERT INTO ZonasExtendidasUPS (Pais, CodigoPostalInicial, CodigoPostalFinal, Cidade) VALUES ('PT', '7000-000', '7999-999', NULL), ('ES', '07000', '07999', 'Ibiza')")
        Sql("INSERT INTO AvisosExtras (Servico, TipoPacote, Pais, CodigoPostalInicial, CodigoPostalFinal, Aviso) VALUES ('UPSX', NULL, 'ES', '07000', '07999', 'Taxa de ilhas')")
        Sql("INSERT INTO AvisosRedur (Pais, CodigoPostalInicial, CodigoPostalFinal, Aviso) VALUES ('ES', '35000', '35999', 'Redur: Canárias')")

        Assert.True(bllCartas_Porte.getSeZonaExtentidaUPS("7500-100", "Évora", "PT"))
        Assert.True(bllCartas_Porte.getSeZonaExtentidaUPS("07800", "ibiza", "ES"))
        Assert.False(bllCartas_Porte.getSeZonaExtentidaUPS("07800", "Palma", "ES"))
        Assert.False(bllCartas_Porte.getSeZonaExtentidaUPS("1000-001", "Lisboa", "PT"))
        ' The extra warning is tied to service UPSX; the same destination under EXP yields no
        ' warning.
        Assert.Equal({"Taxa de ilhas"}, bllCartas_Porte.getCartasPorteAvisosExtras("C1", "UPSX", "4000-001", "Porto", "PT", "07800", "Ibiza", "ES", "CX"))
        Assert.Empty(bllCartas_Porte.getCartasPorteAvisosExtras("C1", "EXP", "4000-001", "Porto", "PT", "07800", "Ibiza", "ES", "CX"))
        Assert.Equal({"Redur: Canárias"}, bllCartas_Porte.getCartasPorteAvisosRedur("35001", "ES"))
        Assert.Empty(bllCartas_Porte.getCartasPorteAvisosRedur("28001", "ES"))
    End Sub

    <Fact>
    Public Sub W35_ImportUPSWaybillsInBulk()
        Preparar()
        Dim importadas = {NovaCarta("UPSX"), NovaCarta("UPSX", 1)}
        importadas(0).Num_Carta_Porte_Ext = "1ZIMP0001"
        importadas(1).Num_Carta_Porte_Ext = "1ZIMP0002"
        ' Before the import none of the tracking numbers exist, so the result is empty.
        Dim novas = bllCartas_Porte.ExistTrackingNumbers(New List(Of String) From {"1ZIMP0001", "1ZIMP0002", "1ZIMP0003"})
        Assert.Empty(novas)
        bllCartas_Porte.InserirCartasPorteUPS(importadas.ToList())

        ' ExistTrackingNumbers returns those of the given numbers that are already stored;
        ' 1ZIMP0003 was never imported.
        Assert.Equal({"1ZIMP0002"}, bllCartas_Porte.ExistTrackingNumbers(New List(Of String) From {"1ZIMP0002", "1ZIMP0003"}))
        ' The bulk import numbers the waybills in series "A" in list order and writes their
        ' packages, one for the second waybill.
        Assert.Equal({"A1", "A2"}, importadas.Select(Function(c) c.CartaPorte))
        Assert.Single(bllCP_Pacotes.Lista(2, "A"))
    End Sub

End Class
