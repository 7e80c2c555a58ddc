''' <summary>
''' Exercises the zone, price, postcode, address, country, status, waybill, route, fuel-surcharge
''' and lookup classes against the database set up by BaseDados, with one Fact per area. Most tests
''' run the same cycle: insert rows, alter one, read the result back through the list and
''' single-record queries, then delete and check it is gone. Rows that the classes under test cannot
''' write are seeded straight into tables through the inherited Sql helper. NovoPedido, NovoEndereco
''' and NovaCarta build shared fixtures. NovaCarta also stores the series, postcode, user, service
''' and prices a waybill depends on, which is why the waybill tests address waybill 1 of series A.
''' </summary>
Public Class ReferenciaTests
    Inherits BaseDados

    <Fact>
    Public Sub R1_MaintainZones()
        ' Zone types must exist before zones that reference them. The test seeds them directly
        ' because neither zone class is shown writing them.
        Sql("INSERT INTO TiposZona (TipoZona) VALUES ('N'), ('I')")
        bllZonas.Inserir(New clsZonas With {.Zona = "Z1", .Descricao = "Continente", .TipoZona = "N"})
        ' Zonas and bllZonas are two front ends over the same zones, so rows written through one
        ' are altered, read and deleted through the other below.
        Zonas.Inserir(New Zona With {.Zona = "Z2", .Descricao = "Ilhas"})
        bllZonas.Alterar(New clsZonas With {.Zona = "Z2", .Descricao = "Açores", .TipoZona = "I"})
        Zonas.Alterar(New Zona With {.Zona = "Z1", .Descricao = "Portugal"})
        ' The expected order follows the zone codes Z1, Z2 rather than the descriptions, which
        ' would put Açores first.
        Assert.Equal({"Portugal", "Açores"}, Zonas.Lista().Select(Function(z) z.Descricao).ToArray())
        Assert.Equal({"Z1", "N"}, {bllZonas.Lista()(0).Zona, bllZonas.Ficha("Z1").TipoZona})
        Assert.Equal("Açores", bllZonas.Pesquisa("Z2").Descricao)
        Assert.Equal({"I", "N"}, bllZonas.getTiposZona().Select(Function(t) t.TipoZona).ToArray())

        ' Deletes one zone through each class, so an empty list proves both Eliminar paths work.
        bllZonas.Eliminar("Z1")
        Zonas.Eliminar("Z2")
        Assert.Empty(bllZonas.Lista())
    End Sub

    <Fact>
    Public Sub R2_AssignCountriesToZones()
        ' An empty client string marks the general assignment for a service and country. A named
        ' client gets its own row under the same service and country.
        Dim zp = Function(c As String, z As String) New clsZonas_Paises With {.Servico = "EXP", .Pais = "ES", .Cliente = c, .Zona = z}
        bllZonas_Paises.Inserir(zp("", "Z1"))
        bllZonas_Paises.Inserir(zp("C1", "Z2"))
        ' Alterar matches on service, country and client, so only C1's row moves from Z2 to Z3 and
        ' the general Z1 row is untouched.
        bllZonas_Paises.Alterar(zp("C1", "Z3"))
        Assert.Equal({"Z1", "Z3"}, bllZonas_Paises.Lista().Select(Function(z) z.Zona).ToArray())
        ' Deleting with the empty client removes only the general row, leaving C1's override as
        ' the single survivor.
        bllZonas_Paises.Eliminar("EXP", "ES", "")
        Assert.Single(bllZonas_Paises.Lista())
        Assert.Equal("Z3", bllZonas_Paises.Ficha("EXP", "ES", "C1").Zona)
    End Sub

    <Fact>
    Public Sub R3_MaintainZonePrices()
        ' Prices are keyed by service, zone, client, package and weight step. Only the weight and
        ' price vary here, so each call addresses a different step of the same table.
        Dim zp = Function(peso As Decimal, preco As Decimal) New clsZonas_Precos With {.Servico = "EXP", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Peso = peso, .Preco = preco}
        bllZonas_Precos.Inserir(zp(1, 5))
        bllZonas_Precos.Inserir(zp(2.5D, 7))
        ' Alterar finds the 2.5 step by its full key and changes only its price, from 7 to 7.5.
        bllZonas_Precos.Alterar(zp(2.5D, 7.5D))
        ' Removes the 1 kg step, so the single remaining row must be the altered 2.5 step.
        bllZonas_Precos.Eliminar("EXP", "Z1", "", "CX", 1)
        Assert.Equal(7.5D, bllZonas_Precos.Lista().Single().Preco)
        Assert.Equal(7.5D, bllZonas_Precos.Ficha("EXP", "Z1", "", "CX", 2.5D).Preco)

        ' Per-kilogram prices use the same key without a weight, so there is one rate per service,
        ' zone, client and package.
        Dim kg = Function(zona As String, preco As Decimal) New clsZona_Preco_KG With {.Servico = "EXP", .Zona = zona, .Cliente = "", .Pacote = "CX", .Preco = preco}
        bllZona_Preco_KG.Inserir(kg("Z1", 0.8D))
        bllZona_Preco_KG.Inserir(kg("Z2", 1.2D))
        bllZona_Preco_KG.Alterar(kg("Z1", 0.9D))
        ' Deleting Z2 leaves only Z1, whose rate was raised from 0.8 to 0.9 by the Alterar above.
        bllZona_Preco_KG.Eliminar("EXP", "Z2", "", "CX")
        Assert.Equal(0.9D, bllZona_Preco_KG.Lista().Single().Preco)
        Assert.Equal(0.9D, bllZona_Preco_KG.Ficha("EXP", "Z1", "", "CX").Preco)
    End Sub

    <Fact>
    Public Sub R4_LinkClientsToZones()
        bllZona_Clientes.Inserir(New clsZona_Clientes With {.Servico = "EXP", .Cliente = "C2", .Zona = "Z1"})
        ' C2 and C1 share zone Z1 under service EXP. Alterar then moves C1 to Z2 while the row
        ' count stays at two.
        bllZona_Clientes.Inserir(New clsZona_Clientes With {.Servico = "EXP", .Cliente = "C1", .Zona = "Z1"})
        bllZona_Clientes.Alterar(New clsZona_Clientes With {.Servico = "EXP", .Cliente = "C1", .Zona = "Z2"})
        Assert.Equal(2, bllZona_Clientes.Lista().Count)
        ' Ficha and Eliminar take no key. The test only asserts that Ficha returns a row with zone
        ' Z2 before Eliminar and Nothing after it.
        Assert.Equal("Z2", bllZona_Clientes.Ficha().Zona)
        bllZona_Clientes.Eliminar()
        Assert.Null(bllZona_Clientes.Ficha())
    End Sub

    <Fact>
    Public Sub R5_ListAnyTableInAGrid()
        ' Each "code:description" string is split on the colon, giving four zones whose
        ' descriptions share the word "Sul" in two cases.
        Array.ForEach({"Z1:Norte", "Z2:Sul", "Z3:Ilha Sul", "Z4:Centro"}, Sub(z) bllZonas.Inserir(New clsZonas With {.Zona = z.Split(":")(0), .Descricao = z.Split(":")(1)}))
        ' The arguments are lowercase table name, key column, page 1, two rows per page, sort
        ' column, descending flag, filter column, filter value and the "cn" (contains) operator.
        ' "Sul" and "Ilha Sul" both match, giving 2 records on 1 page. Descending order by
        ' description puts Sul (Z2) before Ilha Sul (Z3).
        Dim pagina = bllJQLista.Lista("zonas", "Zona", 1, 2, "descricao", False, "Descricao", "Sul", "cn")
        Assert.Equal({2, 1}, {pagina.TotalRegistos, pagina.TotalPaginas})
        Assert.Equal({"Z2", "Z3"}, pagina.Linhas.Rows.Cast(Of DataRow).Select(Function(l) CStr(l("Zona"))).ToArray())
        ' With no filter and three rows per page, 4 records make 2 pages. Page 2 holds only the
        ' fourth row, Z4.
        pagina = bllJQLista.Lista("Zonas", "Zona", 2, 3, "", True, "", "", "")
        Assert.Equal({4, 2, 2}, {pagina.TotalRegistos, pagina.TotalPaginas, pagina.Pagina})
        Assert.Equal("Z4", CStr(pagina.Linhas.Rows(0)("Zona")))

        ' Text carrying extra SQL in the table name, sort column or filter operator must raise
        ' ArgumentException before any statement runs.
        Assert.Throws(Of ArgumentException)(Function() bllJQLista.Lista("Zonas; DROP TABLE Zonas", "Zona", 1, 10, "", True, "", "", ""))
        Assert.Throws(Of ArgumentException)(Function() bllJQLista.Lista("Zonas", "Zona", 1, 10, "Zona--", True, "", "", ""))
        Assert.Throws(Of ArgumentException)(Function() bllJQLista.Lista("Zonas", "Zona", 1, 10, "", True, "Zona", "Z1", "or 1=1"))
        ' All four zones still exist, confirming that none of the rejected calls reached the
        ' database.
        Assert.Equal(4, bllZonas.Lista().Count)
    End Sub

    <Fact>
    Public Sub R6_RecordScansAndCheckBarcodes()
        ' dia is a fixed morning timestamp, and pic builds a scan for a barcode at a given moment
        ' by operator "op".
        Dim dia = New Date(2024, 5, 10, 9, 0, 0), pic = Function(b As String, d As Date) New Picagem With {.BarCode = b, .Data = d, .Operador = "op"}
        ' Inserir returns the scans it refused rather than throwing. Of the four, the repeated B1
        ' at the same moment and the empty barcode are expected back, while B2 three days later is
        ' accepted.
        Dim erros = Picagens.Inserir(New List(Of Picagem) From {pic("B1", dia), pic("B2", dia.AddDays(3)), pic("B1", dia), pic("", dia)})
        Assert.Equal({"B1", ""}, erros.Select(Function(e) e.BarCode).ToArray())
        Assert.All(erros, Sub(e) Assert.False(String.IsNullOrEmpty(e.Erro)))
        ' Only barcodes scanned between the start of dia's day and the next day are returned. B2's
        ' scan is three days later and B3 was never scanned, leaving B1.
        Assert.Equal({"B1"}, Picagens.VerificarBarCodePicagem(New List(Of String) From {"B1", "B2", "B3"}, dia.Date, dia.Date.AddDays(1)))
    End Sub

    Private Shared Function NovoPedido(CartaPorte As String, Optional ComMoradas As Boolean = True) As PedidoCartaPorte
        ' When ComMoradas is False both addresses are Nothing, which is how the tests build an
        ' invalid request.
        Dim m = Function(nome As String) If(ComMoradas, New clsMorada With {.Nome = nome, .Contacto = "Sr. " & nome}, Nothing)
        ' Ten kilos over four boxes with dimensions in centimetres, plus a COD amount.
        ' ConverterPedidoCartaPorte later spreads and rescales these values per package.
        Return New PedidoCartaPorte With {.CartaPorte = CartaPorte, .Cliente = "C1", .Referencia = "R-" & CartaPorte, .COD = 20, .PesoTotal = 10, .NCaixas = 4,
            .Altura = 50, .Comprimento = 40, .Largura = 30, .MoradaRemetente = m("Loja"), .MoradaDestinatario = m("Ana")}
    End Function

    <Fact>
    Public Sub R7_TakeInWaybillRequests()
        ' The list overload of Inserir reports bad requests on Console.Error instead of throwing.
        ' Standard error is redirected into a StringWriter so the message can be asserted.
        Dim erro As New IO.StringWriter, antes = Console.Error
        Console.SetError(erro)
        Try
            PedidosCartaPorte.Inserir(New List(Of PedidoCartaPorte) From {NovoPedido("ABC00001"), NovoPedido("ABC00002", False)})
        Finally
            Console.SetError(antes)
        End Try
        ' The index 1 in the message is the zero-based position of ABC00002, the request without
        ' addresses.
        Assert.Contains("Erro no pedido: 1" & Environment.NewLine & "Morada do remetente inválida", erro.ToString())

        PedidosCartaPorte.Inserir(NovoPedido("ABC00003"))
        Dim pendentes = PedidosCartaPorte.ListaPendentes()
        ' ABC00002 is still pending despite the error reported above, so the batch stores the
        ' invalid request rather than dropping it. The single-record Inserir adds ABC00003 after
        ' it.
        Assert.Equal({"ABC00001", "ABC00002", "ABC00003"}, pendentes.Select(Function(p) p.CartaPorte).ToArray())
        pendentes(1).Erro = "Sem moradas"
        ' Once RegistarErros records the Erro text, the request leaves the pending list and
        ' appears only among pending requests in error.
        PedidosCartaPorte.RegistarErros(New List(Of PedidoCartaPorte) From {pendentes(1)})
        Assert.Equal(2, PedidosCartaPorte.ListaPendentes().Count)
        Assert.Equal("Sem moradas", PedidosCartaPorte.ListaPendentesEmErro().Single().Erro)

        ' Worked example for "ABC00001": the series "ABC" and number 1 come out of the waybill
        ' text. Four boxes share 10 kg, giving 2.5 kg each. Dimensions of 50, 40 and 30 cm become
        ' 0.5, 0.4 and 0.3 m. The COD of 20 turns on Contra_Reembolso, and Para takes the
        ' recipient's contact "Sr. Ana".
        Dim carta = PedidosCartaPorte.ConverterPedidoCartaPorte(pendentes(0))
        Assert.Equal({"ABC", "Loja", "Sr. Ana", "R-ABC00001"}, {carta.Serie, carta.NomeRemetente, carta.Para, carta.ReferenciaCliente})
        Assert.Equal({1, 4}, {carta.Carta_Porte, carta.Pacotes.Count})
        Assert.True(carta.Contra_Reembolso)
        Assert.All(carta.Pacotes, Sub(p) Assert.Equal({2.5D, 0.5D, 0.4D, 0.3D}, {p.Peso, p.Altura, p.Comprimento, p.Largura}))
        ' A missing request converts to Nothing instead of raising.
        Assert.Null(PedidosCartaPorte.ConverterPedidoCartaPorte(Nothing))
    End Sub

    <Fact>
    Public Sub R8_MaintainPostcodes()
        Dim cp = Function(c As String, l As String) New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = c, .Localidade = l}
        bllCodigos_Postais.Inserir(cp("1000", "Lisboa"))
        bllCodigos_Postais.Inserir(cp("4000", "Porto"))
        bllCodigos_Postais.Alterar(cp("4000", "Porto Centro"))
        Assert.Equal({"Lisboa", "Porto Centro"}, bllCodigos_Postais.Lista().Select(Function(c) c.Localidade).ToArray())
        ' The postcode lookup is per country: 1000 exists only under PT, so ES returns an empty
        ' table.
        Assert.Equal({1, 0}, {bllCodigos_Postais.Ver_Codigos_Postais("PT", "1000").Rows.Count, bllCodigos_Postais.Ver_Codigos_Postais("ES", "1000").Rows.Count})
        ' Deletion needs the full key of country, postcode and locality, since one postcode can
        ' hold several localities.
        bllCodigos_Postais.Eliminar("PT", "1000", "Lisboa")
        Assert.Null(bllCodigos_Postais.Ficha("PT", "1000", "Lisboa"))
        Assert.Equal("Porto Centro", bllCodigos_Postais.ListaLocalidade("PT", "4000").Single().Localidade)
    End Sub

    <Fact>
    Public Sub R9_MaintainInternalPostcodes()
        ' Reflection clears every non-public shared field of type List(Of CodigoPostalInterno) on
        ' bllCodigos_Postais. This stops cached lists built by an earlier test from hiding this
        ' test's data. It runs at the start and again at the end.
        Dim LimparCaches = Sub() Array.ForEach(GetType(bllCodigos_Postais).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static),
                                               Sub(f) If f.FieldType Is GetType(List(Of CodigoPostalInterno)) Then f.SetValue(Nothing, Nothing))
        LimparCaches()
        ' Each internal postcode has a prefix, a fixed suffix and three flags. The three rows
        ' cover a sede entry, a RotaES entry and an inactive entry.
        Dim cp = Function(p As String, rotaES As Boolean, sede As Boolean, ativo As Boolean) New CodigoPostalInterno With {.Prefixo = p, .Sufixo = "1", .RotaES = rotaES, .GeralSede = sede, .Ativo = ativo}
        bllCodigos_Postais.GravarInternos(New List(Of CodigoPostalInterno) From {cp("1000", False, True, True), cp("4000", True, False, True), cp("8000", False, False, False)})
        Dim Px = Function(l As List(Of CodigoPostalInterno)) String.Join(",", l.Select(Function(c) c.Prefixo))
        ' Worked through the three rows: the full list keeps the inactive 8000. The active lists,
        ' cached or not, hold 1000 and 4000. Excluding RotaES drops 4000, the sede filter keeps
        ' only 1000, and the RotaES cache keeps only 4000.
        Assert.Equal({"1000,4000,8000", "1000,4000", "1000,4000", "1000", "1000", "1000", "1000", "4000"}, {bllCodigos_Postais.ListaInternosTodos(),
            bllCodigos_Postais.ListaInternos(), bllCodigos_Postais.ListaInternosCach(), bllCodigos_Postais.ListaInternosSemRotaES(), bllCodigos_Postais.ListaInternosSemRotaESCach(),
            bllCodigos_Postais.ListaInternosGeralSede(), bllCodigos_Postais.ListaInternosCachGeralSede(), bllCodigos_Postais.ListaInternosCachRotaES()}.Select(Px))

        ' Saving a one-row set replaces the earlier three. Both cached lists now show only 2000,
        ' so GravarInternos refreshes the caches as well as the table.
        bllCodigos_Postais.GravarInternos(New List(Of CodigoPostalInterno) From {cp("2000", False, False, True)})
        Assert.Equal({"2000", "2000"}, {Px(bllCodigos_Postais.ListaInternosCach()), Px(bllCodigos_Postais.ListaInternosSemRotaESCach())})
        LimparCaches()
    End Sub

    <Fact>
    Public Sub R10_MaintainMencad()
        bllMencad.Inserir(New clsMencad With {.Pais = "PT", .Codigo_Postal = "1000", .Descricao = "A"})
        bllMencad.Inserir(New clsMencad With {.Pais = "PT", .Codigo_Postal = "2000", .Descricao = "B"})
        bllMencad.Alterar(New clsMencad With {.Pais = "PT", .Codigo_Postal = "2000", .Descricao = "C"})
        ' Mencad rows are keyed by country and postcode, so deleting PT/1000 leaves only the
        ' altered 2000 row with description C.
        bllMencad.Eliminar("PT", "1000")
        Assert.Equal("C", bllMencad.Lista().Single().Descricao)
        Assert.Null(bllMencad.Ficha("PT", "1000"))
    End Sub

    Private Shared Function NovoEndereco(Codigo As String, Optional Pais As String = "PT") As clsEnderecos
        ' A complete PT address for client C1. Callers change the code, the country or individual
        ' fields to build the variants they need.
        Return New clsEnderecos With {.Codigo = Codigo, .Cliente = "C1", .Nome = "Ana", .Morada1 = "R", .CodigoPostal = "1000", .Cidade = "L", .Pais = Pais, .Telefone = "21"}
    End Function

    <Fact>
    Public Sub R11_KeepAClientsAddressBook()
        Dim casa = NovoEndereco("CASA"), loja = NovoEndereco("LOJA", "US")
        ' The US address carries a state, which the store keeps and Ficha returns below.
        loja.USA_Estado = "NY"
        bllEnderecos.Inserir(casa)
        bllEnderecos.Inserir(loja)
        Assert.Equal(2, bllEnderecos.Lista("C1").Count)
        ' Inserir fills ID_Endereco on the object passed in. VerEnderecoID returns that ID as text
        ' for a code and client.
        Assert.Equal(casa.ID_Endereco.ToString(), bllEnderecos.VerEnderecoID("CASA", "C1"))
        Assert.Equal("NY", bllEnderecos.Ficha("C1", "LOJA").USA_Estado)
        ' Lookups are scoped to the client: C2 cannot read C1's address even with the right ID.
        Assert.Null(bllEnderecos.Ficha("C2", casa.ID_Endereco))
        casa.Nome = "Casa"
        bllEnderecos.Alterar(casa)
        Assert.Equal("Casa", bllEnderecos.Ficha(casa.ID_Endereco.ToString()).Nome)

        ' Deleting with the wrong client leaves the address in place, as the next assertion
        ' checks.
        bllEnderecos.Eliminar(loja.ID_Endereco.ToString(), "C2")
        Assert.NotNull(bllEnderecos.Ficha("C1", loja.ID_Endereco))
        bllEnderecos.Eliminar(loja.ID_Endereco.ToString(), "C1")
        ' The one-argument Eliminar deletes by ID alone, with no client check.
        bllEnderecos.Eliminar(casa.ID_Endereco.ToString())
        Assert.Empty(bllEnderecos.Lista("C1"))
        ' Inserir_Lista stores a whole list under the client passed as the second argument.
        ' Eliminar_Todos then removes every address of that client.
        bllEnderecos.Inserir_Lista(New List(Of clsEnderecos) From {NovoEndereco("A1"), NovoEndereco("A2")}, "C1")
        Assert.Equal(2, bllEnderecos.Lista("C1").Count)
        bllEnderecos.Eliminar_Todos("C1")
        Assert.Empty(bllEnderecos.Lista("C1"))
    End Sub

    <Fact>
    Public Sub R12_MaintainStandAloneAddresses()
        Sql("INSERT INTO TiposMorada (Tipo) VALUES ('R'), ('E')")
        Dim a As New clsMorada With {.Nome = "Loja", .Morada1 = "R", .CodigoPostal = "1000", .Cidade = "Lisboa", .Pais = "PT", .Estado = "XX"}
        Dim b As New clsMorada With {.Nome = "Armazém", .Morada1 = "R", .CodigoPostal = "10001", .Cidade = "NY", .Pais = "US", .Estado = "NY"}
        bllMoradas.Inserir(a)
        bllMoradas.Inserir(b)
        Assert.Equal(2, bllMoradas.Lista().Count)
        ' The PT address was saved with state XX but reads back with an empty state, while the US
        ' address below keeps NY. The state is stored only where the country requires one.
        Assert.Equal("", bllMoradas.Ficha(a.Morada.Value).Estado)
        b.Cidade = "Albany"
        bllMoradas.Alterar(b)
        Dim ficha = bllMoradas.Ficha(b.Morada.Value)
        Assert.Equal({"Albany", "NY"}, {ficha.Cidade, ficha.Estado})
        ' Stand-alone addresses are keyed by the nullable Morada value that Inserir filled in on
        ' the object.
        bllMoradas.Eliminar(a.Morada.Value)
        Assert.Null(bllMoradas.Ficha(a.Morada.Value))
        ' Address types come back sorted by code, E before R.
        Assert.Equal({"E", "R"}, bllMoradas.TiposMorada().Select(Function(t) t.Tipo).ToArray())
    End Sub

    <Fact>
    Public Sub R13_MaintainCountries()
        bllPaises.Inserir(New clsPaises With {.Pais = "PT", .Nome = "Portugal", .UE = True})
        bllPaises.Inserir(New clsPaises With {.Pais = "US", .Nome = "USA", .UE = True})
        ' Alterar replaces the whole record. UE is left at its default False here, so the US drops
        ' out of the EU list even though it was inserted with UE True.
        bllPaises.Alterar(New clsPaises With {.Pais = "US", .Nome = "EUA"})
        Assert.Equal({"EUA", "Portugal"}, bllPaises.Lista().Select(Function(p) p.Nome).ToArray())
        Assert.Equal("PT", bllPaises.ListaUE().Single().Pais)
        ' Zone types matter below: INT is type E and NAC is type N. DisponiveisServico filters on
        ' that type.
        bllZonas.Inserir(New clsZonas With {.Zona = "INT", .TipoZona = "E"})
        bllZonas.Inserir(New clsZonas With {.Zona = "NAC", .TipoZona = "N"})
        Dim zp = Sub(s As String, p As String, z As String) bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = s, .Pais = p, .Cliente = "", .Zona = z})
        zp("EXP", "US", "INT")
        zp("EXP", "PT", "NAC")
        zp("UPS", "US", "INT")
        ' Servicos lists each service with a zone assignment for the country, here EXP and UPS for
        ' the US.
        Assert.Equal({"EXP", "UPS"}, bllPaises.Servicos("US").Rows.Cast(Of DataRow).Select(Function(l) CStr(l("Servico"))).ToArray())
        ' Under EXP only the US sits in a type-E zone, since PT is mapped to the type-N zone NAC.
        Assert.Equal("US", bllPaises.DisponiveisServico("EXP", "E").Single().Pais)

        Sql("INSERT INTO Paises_Estados (Pais, Estado) VALUES ('US', 'NY'), ('US', 'CA'), ('CA', 'QC')")
        ' States are filtered by country and sorted by code, so CA comes before NY. The
        ' parameterless overload returns all three rows, including the Canadian one.
        Assert.Equal({"CA", "NY"}, bllPaises.Estados("US").Select(Function(e) e.Estado).ToArray())
        Assert.Equal(3, bllPaises.Estados().Count)
        bllPaises.Eliminar("PT")
        Assert.Null(bllPaises.Ficha("PT"))
    End Sub

    <Fact>
    Public Sub R14_MaintainStatusCodes()
        bllEstados.Inserir(New clsEstados With {.Estado = "ENT", .PDA = True})
        bllEstados.Inserir(New clsEstados With {.Estado = "AUS", .PDA = True, .TipoIncidencia = TiposIncidencia.Entrega})
        bllEstados.Inserir(New clsEstados With {.Estado = "FAT", .Interno = True})
        ' Alterar overwrites the whole status. ENT loses its PDA flag and gains a description and
        ' the Recolha incident type, which is why it leaves ListaPDAs and appears under
        ' ListaIncidencias(Recolha).
        bllEstados.Alterar(New clsEstados With {.Estado = "ENT", .Descricao = "Loja fechada", .TipoIncidencia = TiposIncidencia.Recolha})
        Assert.Equal(3, bllEstados.Lista().Count)
        Assert.Equal("AUS", bllEstados.ListaPDAs().Single().Estado)
        Assert.Equal("FAT", bllEstados.ListaEstadosInternos().Single().Estado)
        Assert.Equal("Loja fechada", bllEstados.ListaIncidencias(TiposIncidencia.Recolha).Single().Descricao)
        Assert.Equal(TiposIncidencia.Entrega, bllEstados.Ficha("AUS").TipoIncidencia)
        bllEstados.Eliminar("FAT")
        Assert.Null(bllEstados.Ficha("FAT"))
    End Sub

    ''' <summary>
    ''' Writes every reference row a waybill needs, namely series A, postcode, client user, active
    ''' EXP service with its PT zone and client prices, then inserts one waybill with two 2 kg
    ''' packages. Tests calling it refer to that waybill as number 1 of series A.
    ''' </summary>
    Private Function NovaCarta() As clsCartas_Porte
        bllSeries.Inserir(New clsSeries With {.Serie = "A"})
        bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "1000-001", .Localidade = "Lisboa"})
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C1", .Particular = False})
        bllServicos.Inserir(New clsServicos With {.Servico = "EXP", .Empresa = "TRANS", .ServicoInterno = "EXP", .Ativo = True, .N_Volumes_MAX = 5, .Peso_Max = 30, .Peso_Max_CP = 100})
        bllServicos.GravarServicoZona(New ServicoZona With {.Servico = "EXP", .Zona = "PT", .Tipo = "N", .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}}})
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "EXP"}, "op")
        Dim umaCarta As New clsCartas_Porte With {.Cliente = "C1", .Utilizador = "C1", .Servico = "EXP", .Tipo_Pacote = "CX", .NomeRemetente = "Loja", .Morada1Remetente = "R",
            .CodigoPostalRemetente = "1000-001", .CidadeRemetente = "Lisboa", .PaisRemetente = "PT", .NomeDestinatario = "Ana", .Morada1Destinatario = "R",
            .CodigoPostalDestinatario = "1000-001", .CidadeDestinatario = "Lisboa", .PaisDestinatario = "PT", .TelefoneDestinatario = "21"}
        umaCarta.Pacotes.AddRange({New clsCP_Pacotes With {.Descricao = "L", .Peso = 2}, New clsCP_Pacotes With {.Descricao = "L", .Peso = 2}})
        ' Inserir fills in the waybill's number and ID on umaCarta, which the callers read back.
        bllCartas_Porte.Inserir(umaCarta)
        Return umaCarta
    End Function

    <Fact>
    Public Sub R15_RecordAndReadAWaybillsStatusHistory()
        Dim carta = NovaCarta(), dia = New Date(2024, 5, 10, 9, 0, 0)
        ' The REC status carries operator "op" and validation code X1. Both are used by the
        ' Tracking and Eliminar calls below.
        bllCP_Estados.Inserir(New clsCP_Estados With {.Carta_Porte = 1, .Serie = "A", .Estado = "REC", .Data = dia, .Operador = "op", .Validacao = "X1"})
        bllCP_Estados.Inserir(New clsCP_Estados With {.Carta_Porte = 1, .Serie = "A", .Estado = "ENT", .Data = dia.AddHours(5)})
        ' Counts the statuses actually stored for the waybill rather than assuming two, because
        ' inserting the waybill may add statuses of its own.
        Dim antes = bllCP_Estados.Lista(1, "A").Count, ent = bllCP_Estados.Ficha(1, "A", "ENT", dia.AddHours(5))
        ent.Observacoes = "Vizinha"
        bllCP_Estados.Alterar(ent)
        Assert.Equal("Vizinha", bllCP_Estados.Ficha(1, "A", "ENT", dia.AddHours(5)).Observacoes)

        ' Tracking finds the same history by series number plus validation code, or by waybill
        ' text plus client. Ver_Estados_ID finds it by the waybill's ID. All three must match the
        ' count.
        Assert.Equal({antes, antes, antes}, {bllCP_Estados.Tracking(1, "A", "X1").Count, bllCP_Estados.Tracking(carta.CartaPorte, "C1").Count, bllCP_Estados.Ver_Estados_ID(carta.ID).Rows.Count})
        ' A wrong validation code or another client's name returns no statuses at all.
        Assert.Equal({0, 0}, {bllCP_Estados.Tracking(1, "A", "errada").Count, bllCP_Estados.Tracking(carta.CartaPorte, "C2").Count})
        ' Deletion needs the full key of number, series, status and exact timestamp, plus the
        ' operator recorded in the audit log.
        bllCP_Estados.Eliminar(1, "A", "REC", dia, "op")
        Assert.Equal(antes - 1, bllCP_Estados.Lista(1, "A").Count)
        ' Expects a single audit entry for "op" in the minute around now.
        Assert.Single(Logs.getOperadorLogs("op", Now.AddMinutes(-1), Now.AddMinutes(1)))
    End Sub

    <Fact>
    Public Sub R16_QueueStatusNotifications()
        NovaCarta()
        ' A new status for waybill 1 with no notification recorded yet becomes due for
        ' notification to the waybill's client C1.
        bllCP_Estados.Inserir(New clsCP_Estados With {.Carta_Porte = 1, .Serie = "A", .Estado = "ENT", .Data = Now})
        Dim porNotificar = bllCP_Estados.ListaPorNotificar("C1")
        Assert.Contains("ENT", porNotificar.Select(Function(n) n.Estado))
        Assert.Empty(bllCP_Estados.ListaPorNotificar("C2"))
        ' Marks one status as notified. The empty list in the next call is accepted and changes
        ' nothing, so the due count drops by exactly one.
        bllCP_Estados.RegistarNotificacao(New List(Of Long) From {porNotificar(0).ID})
        bllCP_Estados.RegistarNotificacao(New List(Of Long))
        Assert.Equal(porNotificar.Count - 1, bllCP_Estados.ListaPorNotificar("C1").Count)
    End Sub

    <Fact>
    Public Sub R30_EditOrReadAWaybillsPackages()
        NovaCarta()
        ' The two packages inserted by NovaCarta are numbered 1 and 2 within the waybill.
        Assert.Equal(New Short() {1, 2}, bllCP_Pacotes.Lista(1, "A").Select(Function(p) p.Id_Pacote).ToArray())
        Dim pacote = bllCP_Pacotes.Ficha(1, "A", 2)
        pacote.Peso = 3.5D
        bllCP_Pacotes.Alterar(pacote)
        bllCP_Pacotes.Eliminar(1, "A", 1)
        Assert.Equal(3.5D, bllCP_Pacotes.Lista(1, "A").Single().Peso)
        ' Waybill 2 of series A does not exist, so its package list is empty rather than an error.
        Assert.Empty(bllCP_Pacotes.Lista(2, "A"))
    End Sub

    <Fact>
    Public Sub R17_MaintainBranches()
        ' A branch holds its own address objects, Morada and later Centro. OPO is saved without
        ' any, and its Morada reads back as Nothing.
        Dim lis As New Filial With {.Filial = "LIS", .Nome = "Lisboa", .Morada = New clsMorada With {.Nome = "Sede", .Cidade = "Lisboa"}}
        Filiais.Inserir(lis)
        Filiais.Inserir(New Filial With {.Filial = "OPO", .Nome = "Porto"})
        Assert.Equal(2, Filiais.Lista().Count)
        Assert.Null(Filiais.Ficha("OPO").Morada)

        lis.Nome = "LX"
        lis.Morada.Cidade = "Loures"
        lis.Centro = New clsMorada With {.Cidade = "Alverca"}
        ' One Alterar updates the branch name, edits its existing address and adds the Centro
        ' address, all of which Ficha reads back.
        Filiais.Alterar(lis)
        Dim ficha = Filiais.Ficha("LIS")
        Assert.Equal({"LX", "Sede", "Loures", "Alverca"}, {ficha.Nome, ficha.Morada.Nome, ficha.Morada.Cidade, ficha.Centro.Cidade})
        Filiais.Eliminar("OPO")
        Assert.Null(Filiais.Ficha("OPO"))
    End Sub

    <Fact>
    Public Sub R18_MaintainRoutes()
        ' Rotas.Gravar both inserts and updates. Saving R1 a second time replaces its description
        ' instead of adding a fourth route.
        Dim r = Sub(rota As String, d As String, t As RotaTipos, f As String) Rotas.Gravar(New Rota With {.Rota = rota, .Descricao = d, .Tipo = t, .Filial = f})
        r("R1", "Centro", RotaTipos.Entrega, "LIS")
        r("R2", "Norte", RotaTipos.Entrega, "OPO")
        r("R3", "Recolhas", RotaTipos.Recolha, "LIS")
        r("R1", "Baixa", RotaTipos.Entrega, "LIS")
        Assert.Equal(3, Rotas.Lista().Count)
        Assert.Equal({"R1", "R2"}, Rotas.Lista(RotaTipos.Entrega).Select(Function(x) x.Rota).ToArray())
        ' Filtering by type and branch leaves only R1 under LIS, now described as Baixa.
        Assert.Equal("Baixa", Rotas.Lista(RotaTipos.Entrega, "LIS").Single().Descricao)
        Assert.Equal(RotaTipos.Recolha, Rotas.Ficha("R3").Tipo)
        Rotas.Eliminar("R3")
        Assert.Null(Rotas.Ficha("R3"))
    End Sub

    <Fact>
    Public Sub R19_ExchangeRoutingData()
        ' antes is set one second back so that rows written just after it fall inside the change
        ' window.
        Dim antes = Now.AddSeconds(-1), r = Function(cp As String, rota As String) New TransportaRouting With {.Pais = "PT", .CodigoPostal = cp, .Rota = rota}
        Routing.Inserir(New List(Of TransportaRouting) From {r("1000", "R1"), r("4000", "R2")})
        ' A second routing batch for postcode 1000 replaces route R1 with R9 instead of adding a
        ' row.
        Routing.Inserir(New List(Of TransportaRouting) From {r("1000", "R9")})
        ' The object-tracking overload of Inserir writes nothing to routing, so the change list
        ' below still holds just two rows.
        Routing.Inserir(New List(Of TransportaObjectTracking) From {New TransportaObjectTracking With {.CartaPorte = "A1", .Estado = "ENT", .Data = Now}})
        ' Changes since antes return the current route per postcode, R9 for 1000 and R2 for 4000.
        ' A start time a minute ahead returns nothing.
        Assert.Equal({"R9", "R2"}, Routing.ListaAtualizacaoRouting(antes).Select(Function(x) x.Rota).ToArray())
        Assert.Empty(Routing.ListaAtualizacaoRouting(Now.AddMinutes(1)))

        Sql("INSERT INTO EnvialiaAgencias VALUES ('A1', 'Madrid', '2024-01-01'), ('A2', 'Vigo', '2024-03-01');" &
            "INSERT INTO EnvialiaCodigosPostaisAgencias VALUES ('28001', 'A1', '2024-01-01'), ('36201', 'A2', '2024-03-01')")
        ' Only rows dated after 1 February are returned: agency A2 and postcode 36201, both dated
        ' 1 March.
        Assert.Equal("A2", Routing.ListaAtualizacaoEnvialiaAgencias(New Date(2024, 2, 1)).Single().Agencia)
        Assert.Equal("36201", Routing.ListaAtualizacaoEnvialiaCodigosPostaisAgencias(New Date(2024, 2, 1)).Single().CodigoPostal)
    End Sub

    <Fact>
    Public Sub R20_CollectPODsAndDACs()
        Dim ids = {Guid.NewGuid(), Guid.NewGuid()}
        Sql($"INSERT INTO TalnoNixPODs VALUES ('{ids(0)}', 'A1', '2024-01-01', 'Ana'), ('{ids(1)}', 'A2', '2024-01-02', 'Rui');" &
            $"INSERT INTO TalnoNixDACs VALUES ('{ids(0)}', 'A1', '2024-01-01'), ('{ids(1)}', 'A2', '2024-01-02')")
        ' The GUID IDs are written into the SQL text. Both readers return the rows in insertion
        ' order.
        Assert.Equal(ids, Routing.getPODs().Select(Function(p) p.ID).ToArray())
        Assert.Equal(ids, DACs.getDACs().Select(Function(d) d.ID).ToArray())
        ' POD and DAC rows are deleted independently: removing ids(0) from PODs and ids(1) from
        ' DACs leaves a different waybill in each table.
        Routing.deletePods(New List(Of Guid) From {ids(0)})
        DACs.deleteDACs(New List(Of Guid) From {ids(1)})
        Assert.Equal("A2", Routing.getPODs().Single().CartaPorte)
        Assert.Equal("A1", DACs.getDACs().Single().CartaPorte)
    End Sub

    <Fact>
    Public Sub R21_RecordFuelSurcharges()
        Dim taxas = Function(v As Decimal) New List(Of TaxaCombustivel) From {New TaxaCombustivel With {.Servico = "EXP", .Taxa = v}}
        ' mes is the first day of the current month. One set is dated a month earlier (rate 5,
        ' diesel reference 1.5) and one the day after mes (rate 7, reference 1.7).
        Dim mes = New Date(Today.Year, Today.Month, 1)
        TaxasCombustivel.Inserir(mes.AddMonths(-1), taxas(5), "op", 1.5D)
        TaxasCombustivel.Inserir(mes.AddDays(1), taxas(7), "op", 1.7D)
        Assert.Equal(2, TaxasCombustivel.Lista().Count)
        ' The latest set by date is the one with rate 7.
        Assert.Equal(7D, TaxasCombustivel.getUltimasTaxasCombustivelData().Single().Taxa)
        Assert.Equal(5D, TaxasCombustivel.getTaxasCombustivelData(Nothing).Single().Taxa)
        ' The date list is newest first, so its first entry is the set dated the day after mes.
        Assert.Equal(mes.AddDays(1), TaxasCombustivel.getTaxasCombustivelDatas()(0).Data)

        ' On mes itself the set in force is last month's, giving reference 1.5 and rate 5. A year
        ' earlier no set existed, so that lookup returns Nothing.
        Dim referencia = TaxasCombustivel.getTaxasCombustiveleReferenciaGasoleoData(mes)
        Assert.Equal({1.5D, 5D}, {referencia.ValorGasoleoReferencia, referencia.Taxas.Single().Taxa})
        Assert.Equal(1.7D, TaxasCombustivel.getUltimasTaxasCombustiveleReferenciaGasoleoData().ValorGasoleoReferencia)
        Assert.Null(TaxasCombustivel.getTaxasCombustiveleReferenciaGasoleoData(mes.AddYears(-1)))
        ' Deleting the newer set, with the operator for the log, makes last month's rate 5 the
        ' latest again.
        TaxasCombustivel.Eliminar(mes.AddDays(1), "op")
        Assert.Equal(5D, TaxasCombustivel.getUltimasTaxasCombustivelData().Single().Taxa)
    End Sub

    <Fact>
    Public Sub R22_MaintainWeightSteps()
        bllPesos.Inserir(New clsPesos With {.Servico = "EXP", .Pacote = "CX", .Peso = 1, .Descricao = "1 kg"})
        bllPesos.Inserir(New clsPesos With {.Servico = "EXP", .Pacote = "CX", .Peso = 2.5D, .Descricao = "2 kg"})
        bllPesos.Alterar(New clsPesos With {.Servico = "EXP", .Pacote = "CX", .Peso = 2.5D, .Descricao = "2,5 kg"})
        ' Weight steps are keyed by service, package and weight, so removing the 1 kg step leaves
        ' only the renamed 2.5 step.
        bllPesos.Eliminar("EXP", "CX", 1)
        Assert.Single(bllPesos.Lista())
        Assert.Equal("2,5 kg", bllPesos.Ficha("EXP", "CX", 2.5D).Descricao)
    End Sub

    <Fact>
    Public Sub R23_MaintainVATRules()
        ' VAT rule codes are single characters. Alterar changes rule N's rate from 23 to 22.
        bllRegras_Iva.Inserir(New clsRegras_Iva With {.Codigo = "N"c, .Taxa = 23})
        bllRegras_Iva.Inserir(New clsRegras_Iva With {.Codigo = "I"c, .Taxa = 0})
        bllRegras_Iva.Alterar(New clsRegras_Iva With {.Codigo = "N"c, .Taxa = 22})
        bllRegras_Iva.Eliminar("I"c)
        Assert.Single(bllRegras_Iva.Lista())
        Assert.Equal(22D, bllRegras_Iva.Ficha("N"c).Taxa)
    End Sub

    <Fact>
    Public Sub R24_MaintainServiceTypes()
        bllTipo_Servico.Inserir(New clsTipo_Servico With {.Tipo = "N"c, .Descricao = "Nacional"})
        bllTipo_Servico.Inserir(New clsTipo_Servico With {.Tipo = "I"c, .Descricao = "Int"})
        bllTipo_Servico.Alterar(New clsTipo_Servico With {.Tipo = "N"c, .Descricao = "Continente"})
        bllTipo_Servico.Eliminar("I"c)
        Assert.Single(bllTipo_Servico.Lista())
        ' Lista_2 returns the same data as a DataTable, so the description is read from the first
        ' row's column.
        Assert.Equal({"Continente", "Continente"}, {CStr(bllTipo_Servico.Lista_2().Rows(0)("Descricao")), bllTipo_Servico.Ficha("N"c).Descricao})
    End Sub

    <Fact>
    Public Sub R25_MaintainPackageTypes()
        bllTipos_Pacote.Inserir(New clsTipos_Pacote With {.Pacote = "ENV", .Descricao = "Env"})
        bllTipos_Pacote.Inserir(New clsTipos_Pacote With {.Pacote = "CX", .Descricao = "Caixa"})
        bllTipos_Pacote.Alterar(New clsTipos_Pacote With {.Pacote = "CX", .Descricao = "Caixa grande"})
        bllTipos_Pacote.Eliminar("ENV")
        Assert.Single(bllTipos_Pacote.Lista())
        ' Package types also offer a DataTable listing through Lista_2, read here from its first
        ' row.
        Assert.Equal({"Caixa grande", "Caixa grande"}, {CStr(bllTipos_Pacote.Lista_2().Rows(0)("Descricao")), bllTipos_Pacote.Ficha("CX").Descricao})
    End Sub

    <Fact>
    Public Sub R26_MaintainRecipientTypes()
        bllTiposDestinatario.Inserir(New clsTiposDestinatario With {.TipoDestinatario = "E"c, .Descricao = "Empresa"})
        bllTiposDestinatario.Inserir(New clsTiposDestinatario With {.TipoDestinatario = "P"c, .Descricao = "Part"})
        bllTiposDestinatario.Alterar(New clsTiposDestinatario With {.TipoDestinatario = "P"c, .Descricao = "Pessoa"})
        bllTiposDestinatario.Eliminar("E"c)
        Assert.Single(bllTiposDestinatario.Lista())
        Assert.Equal("Pessoa", bllTiposDestinatario.Ficha("P"c).Descricao)
    End Sub

    <Fact>
    Public Sub R27_SetPackageTypesAServiceAllows()
        ' Three package types exist, but EXP is given rows only for CX and ENV, and ENV is
        ' switched off afterwards.
        Array.ForEach({"CX", "ENV", "PAL"}, Sub(p) bllTipos_Pacote.Inserir(New clsTipos_Pacote With {.Pacote = p}))
        Dim sp = Function(s As String, p As String, a As Boolean) New clsServico_Pacotes With {.Servico = s, .Pacotes = p, .Ativo = a}
        bllServico_Pacotes.Inserir(sp("EXP", "CX", True))
        bllServico_Pacotes.Inserir(sp("EXP", "ENV", True))
        bllServico_Pacotes.Inserir(sp("UPS", "PAL", True))
        bllServico_Pacotes.Alterar(sp("EXP", "ENV", False))
        Assert.Equal(3, bllServico_Pacotes.Lista().Count)
        ' ListaCompleta covers every package type for the service. PAL has no EXP row and so is
        ' reported as not active, next to the CX and ENV flags.
        Assert.Equal({"CX:True", "ENV:False", "PAL:False"}, bllServico_Pacotes.ListaCompleta("EXP").Select(Function(s) $"{s.Pacotes}:{s.Ativo}").ToArray())
        bllServico_Pacotes.Eliminar("EXP", "CX")
        Assert.Null(bllServico_Pacotes.Ficha("EXP", "CX"))
        Assert.False(bllServico_Pacotes.Ficha("EXP", "ENV").Ativo)
    End Sub

    <Fact>
    Public Sub R28_MaintainDocumentSeries()
        bllSeries.Inserir(New clsSeries With {.Serie = "A", .Descricao = "Cartas"})
        bllSeries.Inserir(New clsSeries With {.Serie = "B", .Descricao = "Recolhas"})
        bllSeries.Alterar(New clsSeries With {.Serie = "B", .Descricao = "Devoluções"})
        ' Removing series A leaves B, whose description was changed by Alterar.
        bllSeries.Eliminar("A")
        Assert.Single(bllSeries.Lista())
        Assert.Equal("Devoluções", bllSeries.Ficha("B").Descricao)
    End Sub

    <Fact>
    Public Sub R29_MaintainStaffRoles()
        bllCargos.Inserir(New clsCargos With {.Cargo = "EST", .Descricao = "Estafeta"})
        bllCargos.Inserir(New clsCargos With {.Cargo = "ADM", .Descricao = "Adm"})
        bllCargos.Alterar(New clsCargos With {.Cargo = "EST", .Descricao = "Motorista"})
        bllCargos.Eliminar("ADM")
        Assert.Null(bllCargos.Ficha("ADM"))
        Assert.Single(bllCargos.Lista())
        Assert.Equal("Motorista", bllCargos.Ficha("EST").Descricao)
    End Sub

    <Fact>
    Public Sub R31_MaintainConfiguration()
        ' Inserting a parameters object stores PastaAnexos and PastaTabelas as two separate
        ' property rows. Adding ServicoInterno gives three in all.
        bllConfiguracao.Inserir(New clsParametros With {.PastaAnexos = "/a", .PastaTabelas = "/t"})
        bllConfiguracao.Inserir(New clsConfiguracao With {.Propriedade = "ServicoInterno", .Valor = "EXP"})
        Assert.Equal(3, bllConfiguracao.Lista().Count)
        bllConfiguracao.Alterar(New clsConfiguracao With {.Propriedade = "PastaAnexos", .Valor = "/b"})
        ' Parametros reads the property rows back into one object, so the Alterar on PastaAnexos
        ' shows up as "/b".
        Dim parametros = bllConfiguracao.Parametros()
        Assert.Equal({"/b", "/t", "EXP"}, {parametros.PastaAnexos, parametros.PastaTabelas, bllConfiguracao.Ficha("ServicoInterno").Valor})
        bllConfiguracao.Eliminar("ServicoInterno")
        Assert.Null(bllConfiguracao.Ficha("ServicoInterno"))
    End Sub

    <Fact>
    Public Sub R32_ReadLookupLists()
        ' Lookup tables are seeded directly because their classes are only read here.
        Sql("INSERT INTO Feriados VALUES ('2024-12-25', 'Natal'); INSERT INTO MetodosPagamento VALUES ('MB', ''); INSERT INTO Opcoes VALUES ('SMS', '');" &
            $"INSERT INTO ContactoFuncoes VALUES ('FIN', ''); INSERT INTO Comerciais VALUES ('{Guid.NewGuid()}', 'Rui'); INSERT INTO UPS_Contas VALUES ('1A559W', '');" &
            "INSERT INTO DataBaseFichas VALUES (7, 'Lisboa')")
        Assert.Equal(New Date(2024, 12, 25), Feriados.Lista().Single().Data)
        Assert.Equal({"MB", "SMS", "FIN", "Rui", "1A559W"}, {MetodosPagamento.Lista().Single().Codigo, Opcoes.Lista().Single().Opcao,
            ContactoFuncoes.Lista().Single().Funcao, Comerciais.Lista().Single().Nome, UPS_Conversoes.Lista().Single().Conta})
        Assert.Single(DataBaseFichas.Lista())
        ' The key "007" finds the row stored as 7, so the code is matched by numeric value. "9"
        ' matches nothing.
        Assert.Equal("Lisboa", DataBaseFichas.Ficha("007").BaseDados)
        Assert.Null(DataBaseFichas.Ficha("9"))
    End Sub

    <Fact>
    Public Sub R33_ReadAnOperatorsAuditLog()
        Dim inicio = Now.AddMinutes(-1)
        ' An empty rate list is still recorded and logged under its operator. Rui's entry is there
        ' to show that the log is filtered by operator.
        TaxasCombustivel.Inserir(Today, New List(Of TaxaCombustivel), "ana", 1.6D)
        TaxasCombustivel.Inserir(Today.AddDays(1), New List(Of TaxaCombustivel), "rui", 1.6D)
        TaxasCombustivel.Eliminar(Today, "ana")
        Dim linhas = Logs.getOperadorLogs("ana", inicio, Now.AddMinutes(1))
        Assert.Equal(2, linhas.Count)
        Assert.All(linhas, Sub(l) Assert.Equal("ana", l.Operador))
        ' Ana's entries come back in time order, so the deletion made after her insert is the
        ' second line.
        Assert.StartsWith("Eliminou", linhas(1).Descricao)
        ' A window ending at inicio, before any of these writes, returns nothing.
        Assert.Empty(Logs.getOperadorLogs("ana", inicio.AddDays(-2), inicio))
    End Sub

    <Fact>
    Public Sub Validations_RejectIncompleteRecords()
        ' One exception lists every missing field. The message must name the zone code and then
        ' the zone name.
        Dim ex = Assert.Throws(Of Exception)(Sub() Zonas.Inserir(New Zona))
        Assert.Matches("código da zona(.|\s)+nome da zona", ex.Message)
        Assert.Throws(Of Exception)(Sub() Zonas.Alterar(New Zona With {.Zona = "Z1"}))

        ex = Assert.Throws(Of Exception)(Sub() Filiais.Inserir(New Filial With {.Nome = "Lisboa"}))
        ' Each validation line ends with vbCrLf, including the last one, so the message is matched
        ' exactly with the trailing line break.
        Assert.Equal("Tem de preencher o código da filial." & vbCrLf, ex.Message)
        Assert.Throws(Of Exception)(Sub() Filiais.Alterar(New Filial With {.Filial = "LIS"}))

        Dim mensagem = Assert.Throws(Of Exception)(Sub() bllMoradas.Inserir(New clsMorada With {.Pais = "US"})).Message
        ' A US address with nothing else filled in yields five non-empty message lines, the last
        ' asking for the state the US requires.
        Assert.Equal(5, mensagem.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.EndsWith("Tem de escolher o estado." & Environment.NewLine, mensagem)
        ' Validating a missing address raises an exception instead of returning a result.
        Assert.Throws(Of Exception)(Function() bllMoradas.Valida(Nothing))

        ' The lowercase country "ca" still triggers the state requirement, and the cleared phone
        ' adds a second message line before it.
        Dim endereco = NovoEndereco("X", "ca")
        endereco.Telefone = ""
        ex = Assert.Throws(Of Exception)(Sub() bllEnderecos.Inserir(endereco))
        Assert.Equal({"Tem de especificar o telefone", "Tem de especificar o estado"}, ex.Message.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries))
        ' An empty ID, an unknown ID with an empty client, or an empty client for Eliminar_Todos
        ' all raise exceptions.
        Assert.Throws(Of Exception)(Sub() bllEnderecos.Eliminar(""))
        Assert.Throws(Of Exception)(Sub() bllEnderecos.Eliminar(Guid.NewGuid().ToString(), ""))
        Assert.Throws(Of Exception)(Sub() bllEnderecos.Eliminar_Todos(""))

        Dim pedido = NovoPedido("ABC00001")
        pedido.MoradaDestinatario = Nothing
        ' The single-request Inserir throws with the address message, unlike the list overload
        ' that writes errors to standard error.
        Assert.Equal("Morada do destinatário inválida", Assert.Throws(Of Exception)(Sub() PedidosCartaPorte.Inserir(pedido)).Message)
        Assert.True(PedidosCartaPorte.Valida(NovoPedido("ABC00002")))
        ' The failed insert stored nothing, so no requests are pending.
        Assert.Empty(PedidosCartaPorte.ListaPendentes())
    End Sub

End Class
