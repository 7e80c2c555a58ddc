Public Class ReferenciaTests
    Inherits BaseDados

    <Fact>
    Public Sub R1_MaintainZones()
        Sql("INSERT INTO TiposZona (TipoZona, Descricao) VALUES ('N', 'Nacional'), ('I', 'Internacional')")
        bllZonas.Inserir(New clsZonas With {.Zona = "Z1", .Descricao = "Continente", .TipoZona = "N"})
        Zonas.Inserir(New Zona With {.Zona = "Z2", .Descricao = "Ilhas"})
        Assert.Equal({"Z1", "Z2"}, bllZonas.Lista().Select(Function(z) z.Zona).ToArray())
        Assert.Equal({"Continente", "Ilhas"}, Zonas.Lista().Select(Function(z) z.Descricao).ToArray())

        bllZonas.Alterar(New clsZonas With {.Zona = "Z2", .Descricao = "Açores", .TipoZona = "I"})
        Zonas.Alterar(New Zona With {.Zona = "Z1", .Descricao = "Portugal"})
        Assert.Equal("Portugal", bllZonas.Ficha("Z1").Descricao)
        Assert.Equal("N", bllZonas.Ficha("Z1").TipoZona)
        Assert.Equal("Açores", bllZonas.Pesquisa("Z2").Descricao)
        Assert.Equal({"I", "N"}, bllZonas.getTiposZona().Select(Function(t) t.TipoZona).ToArray())

        bllZonas.Eliminar("Z1")
        Zonas.Eliminar("Z2")
        Assert.Null(bllZonas.Ficha("Z1"))
        Assert.Empty(Zonas.Lista())
    End Sub

    <Fact>
    Public Sub R2_AssignCountriesToZones()
        bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = "EXP", .Pais = "ES", .Cliente = "", .Zona = "Z1"})
        bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = "EXP", .Pais = "ES", .Cliente = "C1", .Zona = "Z2"})
        bllZonas_Paises.Alterar(New clsZonas_Paises With {.Servico = "EXP", .Pais = "ES", .Cliente = "C1", .Zona = "Z3"})
        Assert.Equal({"Z1", "Z3"}, bllZonas_Paises.Lista().Select(Function(z) z.Zona).ToArray())
        Assert.Equal("Z3", bllZonas_Paises.Ficha("EXP", "ES", "C1").Zona)

        bllZonas_Paises.Eliminar("EXP", "ES", "")
        Assert.Null(bllZonas_Paises.Ficha("EXP", "ES", ""))
        Assert.Single(bllZonas_Paises.Lista())
    End Sub

    <Fact>
    Public Sub R3_MaintainZonePrices()
        bllZonas_Precos.Inserir(New clsZonas_Precos With {.Servico = "EXP", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Peso = 1, .Preco = 5})
        bllZonas_Precos.Inserir(New clsZonas_Precos With {.Servico = "EXP", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Peso = 2.5D, .Preco = 7})
        bllZonas_Precos.Alterar(New clsZonas_Precos With {.Servico = "EXP", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Peso = 2.5D, .Preco = 7.5D})
        Assert.Equal({5D, 7.5D}, bllZonas_Precos.Lista().Select(Function(p) p.Preco).ToArray())
        bllZonas_Precos.Eliminar("EXP", "Z1", "", "CX", 1)
        Assert.Null(bllZonas_Precos.Ficha("EXP", "Z1", "", "CX", 1))
        Assert.Equal(7.5D, bllZonas_Precos.Ficha("EXP", "Z1", "", "CX", 2.5D).Preco)

        bllZona_Preco_KG.Inserir(New clsZona_Preco_KG With {.Servico = "EXP", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Preco = 0.8D})
        bllZona_Preco_KG.Inserir(New clsZona_Preco_KG With {.Servico = "EXP", .Zona = "Z2", .Cliente = "", .Pacote = "CX", .Preco = 1.2D})
        bllZona_Preco_KG.Alterar(New clsZona_Preco_KG With {.Servico = "EXP", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Preco = 0.9D})
        Assert.Equal({0.9D, 1.2D}, bllZona_Preco_KG.Lista().Select(Function(p) p.Preco).ToArray())
        bllZona_Preco_KG.Eliminar("EXP", "Z2", "", "CX")
        Assert.Null(bllZona_Preco_KG.Ficha("EXP", "Z2", "", "CX"))
        Assert.Equal(0.9D, bllZona_Preco_KG.Ficha("EXP", "Z1", "", "CX").Preco)
    End Sub

    <Fact>
    Public Sub R4_LinkClientsToZones()
        bllZona_Clientes.Inserir(New clsZona_Clientes With {.Servico = "EXP", .Cliente = "C2", .Zona = "Z1"})
        bllZona_Clientes.Inserir(New clsZona_Clientes With {.Servico = "EXP", .Cliente = "C1", .Zona = "Z1"})
        bllZona_Clientes.Alterar(New clsZona_Clientes With {.Servico = "EXP", .Cliente = "C1", .Zona = "Z2"})
        Assert.Equal({"C1", "C2"}, bllZona_Clientes.Lista().Select(Function(z) z.Cliente).ToArray())
        Assert.Equal("Z2", bllZona_Clientes.Ficha().Zona)

        bllZona_Clientes.Eliminar()
        Assert.Empty(bllZona_Clientes.Lista())
        Assert.Null(bllZona_Clientes.Ficha())
    End Sub

    <Fact>
    Public Sub R5_ListAnyTableInAGrid()
        For Each z In {"Z1:Norte", "Z2:Sul", "Z3:Ilha Sul", "Z4:Centro"}
            bllZonas.Inserir(New clsZonas With {.Zona = z.Split(":")(0), .Descricao = z.Split(":")(1)})
        Next
        Dim pagina = bllJQLista.Lista("zonas", "Zona", 1, 2, "descricao", False, "Descricao", "Sul", "cn")
        Assert.Equal(2, pagina.TotalRegistos)
        Assert.Equal(1, pagina.TotalPaginas)
        Assert.Equal({"Z2", "Z3"}, pagina.Linhas.Rows.Cast(Of DataRow).Select(Function(l) CStr(l("Zona"))).ToArray())

        pagina = bllJQLista.Lista("Zonas", "Zona", 2, 3, "", True, "", "", "")
        Assert.Equal({4, 2, 2}, {pagina.TotalRegistos, pagina.TotalPaginas, pagina.Pagina})
        Assert.Equal("Z4", CStr(pagina.Linhas.Rows(0)("Zona")))

        Assert.Throws(Of ArgumentException)(Function() bllJQLista.Lista("Zonas; DROP TABLE Zonas", "Zona", 1, 10, "", True, "", "", ""))
        Assert.Throws(Of ArgumentException)(Function() bllJQLista.Lista("Zonas", "Zona", 1, 10, "Zona--", True, "", "", ""))
        Assert.Throws(Of ArgumentException)(Function() bllJQLista.Lista("Zonas", "Zona", 1, 10, "", True, "Zona", "Z1", "or 1=1"))
        Assert.Equal(4, bllZonas.Lista().Count)
    End Sub

    <Fact>
    Public Sub R6_RecordScansAndCheckBarcodes()
        Dim dia = New Date(2024, 5, 10, 9, 0, 0)
        Dim erros = Picagens.Inserir(New List(Of Picagem) From {
            New Picagem With {.BarCode = "B1", .Data = dia, .Operador = "op"},
            New Picagem With {.BarCode = "B2", .Data = dia.AddDays(3), .Operador = "op"},
            New Picagem With {.BarCode = "B1", .Data = dia, .Operador = "op"},
            New Picagem With {.BarCode = "", .Data = dia, .Operador = "op"}})
        Assert.Equal({"B1", ""}, erros.Select(Function(e) e.BarCode).ToArray())
        Assert.All(erros, Sub(e) Assert.False(String.IsNullOrEmpty(e.Erro)))

        Assert.Equal({"B1"}, Picagens.VerificarBarCodePicagem(New List(Of String) From {"B1", "B2", "B3"}, dia.Date, dia.Date.AddDays(1)))
        Assert.Equal({"B1", "B2"}, Picagens.VerificarBarCodePicagem(New List(Of String) From {"B1", "B2", "B3"}, dia.Date, dia.Date.AddDays(5)))
    End Sub

    Private Shared Function NovoPedido(CartaPorte As String, Optional ComMoradas As Boolean = True) As PedidoCartaPorte
        Dim morada = Function(nome As String) New clsMorada With {.Nome = nome, .Contacto = "Sr. " & nome, .Telefone = "210000000",
            .Morada1 = "Rua 1", .Morada2 = "2º", .CodigoPostal = "1000-001", .Cidade = "Lisboa", .Pais = "PT", .Email = nome & "@exemplo.pt"}
        Return New PedidoCartaPorte With {.CartaPorte = CartaPorte, .Cliente = "C1", .Servico = "EXP", .Referencia = "R-" & CartaPorte,
            .TipoPacote = "CX", .DescricaoVolumes = "Livros", .COD = 20, .PesoTotal = 10, .NCaixas = 4, .Altura = 50, .Comprimento = 40, .Largura = 30,
            .DAC = True, .Valor_Mercadoria = 100, .MoradaRemetente = If(ComMoradas, morada("Loja"), Nothing), .MoradaDestinatario = If(ComMoradas, morada("Ana"), Nothing)}
    End Function

    <Fact>
    Public Sub R7_TakeInWaybillRequests()
        Dim erro As New IO.StringWriter, antes = Console.Error
        Console.SetError(erro)
        Try
            PedidosCartaPorte.Inserir(New List(Of PedidoCartaPorte) From {NovoPedido("ABC00001"), NovoPedido("ABC00002", False)})
        Finally
            Console.SetError(antes)
        End Try
        Assert.Contains("Erro no pedido: 1", erro.ToString())
        Assert.Contains("Morada do remetente inválida", erro.ToString())

        PedidosCartaPorte.Inserir(NovoPedido("ABC00003"))
        Dim pendentes = PedidosCartaPorte.ListaPendentes()
        Assert.Equal({"ABC00001", "ABC00002", "ABC00003"}, pendentes.Select(Function(p) p.CartaPorte).ToArray())
        Assert.Equal("Ana", pendentes(0).MoradaDestinatario.Nome)
        Assert.Null(pendentes(1).MoradaRemetente)

        pendentes(1).Erro = "Sem moradas"
        PedidosCartaPorte.RegistarErros(New List(Of PedidoCartaPorte) From {pendentes(1)})
        Assert.Equal({"ABC00001", "ABC00003"}, PedidosCartaPorte.ListaPendentes().Select(Function(p) p.CartaPorte).ToArray())
        Assert.Equal("Sem moradas", PedidosCartaPorte.ListaPendentesEmErro().Single().Erro)

        Dim carta = PedidosCartaPorte.ConverterPedidoCartaPorte(pendentes(0))
        Assert.Equal({"ABC", "Loja", "Sr. Ana", "R-ABC00001"}, {carta.Serie, carta.NomeRemetente, carta.Para, carta.ReferenciaCliente})
        Assert.Equal(1, carta.Carta_Porte)
        Assert.True(carta.Contra_Reembolso)
        Assert.Equal(4, carta.Pacotes.Count)
        Assert.All(carta.Pacotes, Sub(p) Assert.Equal({2.5D, 0.5D, 0.4D, 0.3D}, {p.Peso, p.Altura, p.Comprimento, p.Largura}))
        Assert.Null(PedidosCartaPorte.ConverterPedidoCartaPorte(Nothing))
    End Sub

    <Fact>
    Public Sub R8_MaintainPostcodes()
        bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "1000-001", .Localidade = "Lisboa"})
        bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "4000-001", .Localidade = "Porto"})
        bllCodigos_Postais.Alterar(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "4000-001", .Localidade = "Porto Centro"})
        Assert.Equal({"Lisboa", "Porto Centro"}, bllCodigos_Postais.Lista().Select(Function(c) c.Localidade).ToArray())
        Assert.Equal("Porto Centro", bllCodigos_Postais.ListaLocalidade("PT", "4000-001").Single().Localidade)
        Assert.Equal(1, bllCodigos_Postais.Ver_Codigos_Postais("PT", "1000-001").Rows.Count)
        Assert.Equal(0, bllCodigos_Postais.Ver_Codigos_Postais("ES", "1000-001").Rows.Count)

        bllCodigos_Postais.Eliminar("PT", "1000-001", "Lisboa")
        Assert.Null(bllCodigos_Postais.Ficha("PT", "1000-001", "Lisboa"))
        Assert.NotNull(bllCodigos_Postais.Ficha("PT", "4000-001", "Porto Centro"))
        Assert.Empty(bllCodigos_Postais.ListaLocalidade("PT", "1000-001"))
    End Sub

    <Fact>
    Public Sub R9_MaintainInternalPostcodes()
        Dim LimparCaches = Sub()
                               For Each f In GetType(bllCodigos_Postais).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Where(Function(c) c.FieldType Is GetType(List(Of CodigoPostalInterno)))
                                   f.SetValue(Nothing, Nothing)
                               Next
                           End Sub
        LimparCaches()
        Dim cp = Function(prefixo As String, filial As String, rotaES As Boolean, sede As Boolean, ativo As Boolean) New CodigoPostalInterno With {
            .Prefixo = prefixo, .Sufixo = "001", .Filial = filial, .RotaES = rotaES, .GeralSede = sede, .Ativo = ativo}
        bllCodigos_Postais.GravarInternos(New List(Of CodigoPostalInterno) From {cp("1000", "sede", False, True, True), cp("4000", "vdc", True, False, True), cp("8000", "sede", False, False, False)})
        Dim Prefixos = Function(l As List(Of CodigoPostalInterno)) String.Join(",", l.Select(Function(c) c.Prefixo))

        Assert.Equal("1000,4000,8000", Prefixos(bllCodigos_Postais.ListaInternosTodos()))
        Assert.Equal("1000,4000", Prefixos(bllCodigos_Postais.ListaInternos()))
        Assert.Equal("1000", Prefixos(bllCodigos_Postais.ListaInternosSemRotaES()))
        Assert.Equal("1000", Prefixos(bllCodigos_Postais.ListaInternosGeralSede()))
        Assert.Equal("1000", Prefixos(bllCodigos_Postais.ListaInternosCachGeralSede()))
        Assert.Equal("4000", Prefixos(bllCodigos_Postais.ListaInternosCachRotaES()))
        Assert.Equal("1000,4000", Prefixos(bllCodigos_Postais.ListaInternosCach()))
        Assert.Equal("1000", Prefixos(bllCodigos_Postais.ListaInternosSemRotaESCach()))
        Assert.Equal("1000,4000", Prefixos(bllCodigos_Postais.ListaInternosCach()))

        bllCodigos_Postais.GravarInternos(New List(Of CodigoPostalInterno) From {cp("2000", "sede", False, False, True)})
        Assert.Equal("2000", Prefixos(bllCodigos_Postais.ListaInternosCach()))
        Assert.Equal("2000", Prefixos(bllCodigos_Postais.ListaInternosSemRotaESCach()))
        LimparCaches()
    End Sub

    <Fact>
    Public Sub R10_MaintainMencad()
        bllMencad.Inserir(New clsMencad With {.Pais = "PT", .Codigo_Postal = "1000-001", .Descricao = "A"})
        bllMencad.Inserir(New clsMencad With {.Pais = "PT", .Codigo_Postal = "2000-001", .Descricao = "B"})
        bllMencad.Alterar(New clsMencad With {.Pais = "PT", .Codigo_Postal = "2000-001", .Descricao = "C"})
        Assert.Equal({"A", "C"}, bllMencad.Lista().Select(Function(m) m.Descricao).ToArray())
        bllMencad.Eliminar("PT", "1000-001")
        Assert.Null(bllMencad.Ficha("PT", "1000-001"))
        Assert.Equal("C", bllMencad.Ficha("PT", "2000-001").Descricao)
    End Sub

    Private Shared Function NovoEndereco(Codigo As String, Optional Pais As String = "PT") As clsEnderecos
        Return New clsEnderecos With {.Codigo = Codigo, .Cliente = "C1", .Nome = "Ana " & Codigo, .Morada1 = "Rua 1", .CodigoPostal = "1000-001",
            .Cidade = "Lisboa", .Pais = Pais, .Telefone = "210000000"}
    End Function

    <Fact>
    Public Sub R11_KeepAClientsAddressBook()
        Dim casa = NovoEndereco("CASA"), loja = NovoEndereco("LOJA", "US")
        loja.USA_Estado = "NY"
        bllEnderecos.Inserir(casa)
        bllEnderecos.Inserir(loja)
        Assert.Equal({"CASA", "LOJA"}, bllEnderecos.Lista("C1").Select(Function(e) e.Codigo).ToArray())
        Assert.Equal(casa.ID_Endereco.ToString(), bllEnderecos.VerEnderecoID("CASA", "C1"))
        Assert.Equal("NY", bllEnderecos.Ficha("C1", "LOJA").USA_Estado)
        Assert.Null(bllEnderecos.Ficha("C2", casa.ID_Endereco))

        casa.Nome = "Casa da Ana"
        bllEnderecos.Alterar(casa)
        Assert.Equal("Casa da Ana", bllEnderecos.Ficha(casa.ID_Endereco.ToString()).Nome)
        bllEnderecos.Eliminar(loja.ID_Endereco.ToString(), "C2")
        Assert.NotNull(bllEnderecos.Ficha("C1", loja.ID_Endereco))
        bllEnderecos.Eliminar(loja.ID_Endereco.ToString(), "C1")
        Assert.Single(bllEnderecos.Lista("C1"))

        Dim lista As New List(Of clsEnderecos) From {NovoEndereco("A1"), NovoEndereco("A2")}
        bllEnderecos.Inserir_Lista(lista, "C1")
        Assert.Equal({"A1", "A2"}, bllEnderecos.Lista("C1").Select(Function(e) e.Codigo).ToArray())
        bllEnderecos.Eliminar(lista(0).ID_Endereco.ToString())
        bllEnderecos.Eliminar_Todos("C1")
        Assert.Empty(bllEnderecos.Lista("C1"))
    End Sub

    <Fact>
    Public Sub R12_MaintainStandAloneAddresses()
        Sql("INSERT INTO TiposMorada (Tipo, Descricao) VALUES ('R', 'Recolha'), ('E', 'Entrega')")
        Dim a As New clsMorada With {.Nome = "Loja", .Morada1 = "Rua 1", .CodigoPostal = "1000-001", .Cidade = "Lisboa", .Pais = "PT", .Estado = "XX"}
        Dim b As New clsMorada With {.Nome = "Armazém", .Morada1 = "Rua 2", .CodigoPostal = "10001", .Cidade = "New York", .Pais = "US", .Estado = "NY"}
        bllMoradas.Inserir(a)
        bllMoradas.Inserir(b)
        Assert.Equal({"Armazém", "Loja"}, bllMoradas.Lista().Select(Function(m) m.Nome).ToArray())
        Assert.Equal("", bllMoradas.Ficha(a.Morada.Value).Estado)
        Assert.Equal("NY", bllMoradas.Ficha(b.Morada.Value).Estado)

        b.Cidade = "Albany"
        bllMoradas.Alterar(b)
        Assert.Equal("Albany", bllMoradas.Ficha(b.Morada.Value).Cidade)
        bllMoradas.Eliminar(a.Morada.Value)
        Assert.Null(bllMoradas.Ficha(a.Morada.Value))
        Assert.Equal({"E", "R"}, bllMoradas.TiposMorada().Select(Function(t) t.Tipo).ToArray())
    End Sub

    <Fact>
    Public Sub R13_MaintainCountries()
        bllPaises.Inserir(New clsPaises With {.Pais = "PT", .Nome = "Portugal", .UE = True})
        bllPaises.Inserir(New clsPaises With {.Pais = "US", .Nome = "Estados Unidos"})
        bllPaises.Inserir(New clsPaises With {.Pais = "CH", .Nome = "Suíça"})
        bllPaises.Alterar(New clsPaises With {.Pais = "CH", .Nome = "Suiça", .UE = False})
        Assert.Equal({"Estados Unidos", "Portugal", "Suiça"}, bllPaises.Lista().Select(Function(p) p.Nome).ToArray())
        Assert.Equal("PT", bllPaises.ListaUE().Single().Pais)
        bllPaises.Eliminar("CH")
        Assert.Null(bllPaises.Ficha("CH"))

        bllZonas.Inserir(New clsZonas With {.Zona = "INT", .Descricao = "Internacional", .TipoZona = "E"})
        bllZonas.Inserir(New clsZonas With {.Zona = "NAC", .Descricao = "Nacional", .TipoZona = "N"})
        bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = "EXP", .Pais = "US", .Cliente = "", .Zona = "INT"})
        bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = "EXP", .Pais = "PT", .Cliente = "", .Zona = "NAC"})
        bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = "UPS", .Pais = "US", .Cliente = "", .Zona = "INT"})
        Assert.Equal({"EXP", "UPS"}, bllPaises.Servicos("US").Rows.Cast(Of DataRow).Select(Function(l) CStr(l("Servico"))).ToArray())
        Assert.Equal("US", bllPaises.DisponiveisServico("EXP", "E").Single().Pais)

        Sql("INSERT INTO Paises_Estados (Pais, Estado, Nome) VALUES ('US', 'NY', 'New York'), ('US', 'CA', 'California'), ('CA', 'QC', 'Quebec')")
        Assert.Equal({"CA", "NY"}, bllPaises.Estados("US").Select(Function(e) e.Estado).ToArray())
        Assert.Equal(3, bllPaises.Estados().Count)
    End Sub

    <Fact>
    Public Sub R14_MaintainStatusCodes()
        bllEstados.Inserir(New clsEstados With {.Estado = "ENT", .Descricao = "Entregue", .PDA = True})
        bllEstados.Inserir(New clsEstados With {.Estado = "AUS", .Descricao = "Ausente", .PDA = True, .TipoIncidencia = TiposIncidencia.Entrega})
        bllEstados.Inserir(New clsEstados With {.Estado = "FAT", .Descricao = "Faturado", .Interno = True})
        bllEstados.Inserir(New clsEstados With {.Estado = "FEC", .Descricao = "Fechado", .TipoIncidencia = TiposIncidencia.Recolha})
        bllEstados.Alterar(New clsEstados With {.Estado = "FEC", .Descricao = "Loja fechada", .TipoIncidencia = TiposIncidencia.Recolha})
        Assert.Equal({"AUS", "ENT", "FAT", "FEC"}, bllEstados.Lista().Select(Function(e) e.Estado).ToArray())
        Assert.Equal({"AUS", "ENT"}, bllEstados.ListaPDAs().Select(Function(e) e.Estado).ToArray())
        Assert.Equal("FAT", bllEstados.ListaEstadosInternos().Single().Estado)
        Assert.Equal("Loja fechada", bllEstados.ListaIncidencias(TiposIncidencia.Recolha).Single().Descricao)
        Assert.Equal(TiposIncidencia.Entrega, bllEstados.Ficha("AUS").TipoIncidencia)
        Assert.Null(bllEstados.Ficha("ENT").TipoIncidencia)

        bllEstados.Eliminar("FAT")
        Assert.Null(bllEstados.Ficha("FAT"))
    End Sub

    ''' <summary>Stores waybill A1 of client C1 (service EXP, two packages) through bllCartas_Porte.Inserir.</summary>
    Private Function NovaCarta() As clsCartas_Porte
        bllSeries.Inserir(New clsSeries With {.Serie = "A", .Descricao = "Cartas de porte"})
        bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "1000-001", .Localidade = "Lisboa"})
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C1", .Nome = "Cliente Um", .Filial = "LIS", .Particular = False})
        bllServicos.Inserir(New clsServicos With {.Servico = "EXP", .Empresa = "TRANS", .ServicoInterno = "EXP", .Ativo = True, .N_Volumes_MAX = 5,
            .Peso_Max = 30, .Volumetria_MAX = 1, .Largura_MAX = 2, .Comprimento_MAX = 2, .Altura_MAX = 2, .Peso_Max_CP = 100, .Volumetria_Max_CP = 2})
        bllServicos.GravarServicoZona(New ServicoZona With {.Servico = "EXP", .Zona = "PT", .Tipo = "Nacional",
            .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}}})
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "EXP"}, "op")
        Dim umaCarta As New clsCartas_Porte With {.Cliente = "C1", .Utilizador = "C1", .Servico = "EXP", .Tipo_Pacote = "CX",
            .NomeRemetente = "Loja", .Morada1Remetente = "Rua 1", .CodigoPostalRemetente = "1000-001", .CidadeRemetente = "Lisboa", .PaisRemetente = "PT",
            .TelefoneRemetente = "210000000", .NomeDestinatario = "Ana", .Morada1Destinatario = "Rua 2", .CodigoPostalDestinatario = "1000-001",
            .CidadeDestinatario = "Lisboa", .PaisDestinatario = "PT", .TelefoneDestinatario = "210000001"}
        For i = 1 To 2
            umaCarta.Pacotes.Add(New clsCP_Pacotes With {.Descricao = "Livros", .Peso = 2, .Altura = 0.5D, .Largura = 0.4D, .Comprimento = 0.3D})
        Next
        bllCartas_Porte.Inserir(umaCarta)
        Return umaCarta
    End Function

    <Fact>
    Public Sub R15_RecordAndReadAWaybillsStatusHistory()
        Dim carta = NovaCarta()
        Dim dia = New Date(2024, 5, 10, 9, 0, 0)
        bllCP_Estados.Inserir(New clsCP_Estados With {.Carta_Porte = 1, .Serie = "A", .Estado = "REC", .Data = dia, .Operador = "op", .Validacao = "X1"})
        bllCP_Estados.Inserir(New clsCP_Estados With {.Carta_Porte = 1, .Serie = "A", .Estado = "ENT", .Data = dia.AddHours(5), .Operador = "op"})
        Dim antes = bllCP_Estados.Lista(1, "A").Count
        Dim ent = bllCP_Estados.Ficha(1, "A", "ENT", dia.AddHours(5))
        ent.Observacoes = "Entregue à vizinha"
        bllCP_Estados.Alterar(ent)
        Assert.Equal("Entregue à vizinha", bllCP_Estados.Ficha(1, "A", "ENT", dia.AddHours(5)).Observacoes)

        Assert.Equal(antes, bllCP_Estados.Tracking(1, "A", "X1").Count)
        Assert.Empty(bllCP_Estados.Tracking(1, "A", "errada"))
        Assert.Equal(antes, bllCP_Estados.Tracking(carta.CartaPorte, "C1").Count)
        Assert.Empty(bllCP_Estados.Tracking(carta.CartaPorte, "C2"))
        Assert.Equal(antes, bllCP_Estados.Ver_Estados_ID(carta.ID).Rows.Count)

        bllCP_Estados.Eliminar(1, "A", "REC", dia, "op")
        Assert.Null(bllCP_Estados.Ficha(1, "A", "REC", dia))
        Assert.Equal(antes - 1, bllCP_Estados.Lista(1, "A").Count)
        Assert.Single(Logs.getOperadorLogs("op", Now.AddMinutes(-1), Now.AddMinutes(1)))
    End Sub

    <Fact>
    Public Sub R16_QueueStatusNotifications()
        NovaCarta()
        bllCP_Estados.Inserir(New clsCP_Estados With {.Carta_Porte = 1, .Serie = "A", .Estado = "ENT", .Data = Now, .Operador = "op"})
        Dim porNotificar = bllCP_Estados.ListaPorNotificar("C1")
        Assert.Contains("ENT", porNotificar.Select(Function(n) n.Estado))
        Assert.Empty(bllCP_Estados.ListaPorNotificar("C2"))

        bllCP_Estados.RegistarNotificacao(New List(Of Long) From {porNotificar(0).ID})
        Assert.Equal(porNotificar.Count - 1, bllCP_Estados.ListaPorNotificar("C1").Count)
        bllCP_Estados.RegistarNotificacao(porNotificar.Select(Function(n) n.ID).ToList())
        bllCP_Estados.RegistarNotificacao(New List(Of Long))
        Assert.Empty(bllCP_Estados.ListaPorNotificar("C1"))
    End Sub

    <Fact>
    Public Sub R30_EditOrReadAWaybillsPackages()
        NovaCarta()
        Assert.Equal(New Short() {1, 2}, bllCP_Pacotes.Lista(1, "A").Select(Function(p) p.Id_Pacote).ToArray())
        Dim pacote = bllCP_Pacotes.Ficha(1, "A", 2)
        pacote.Peso = 3.5D
        pacote.Descricao = "Discos"
        bllCP_Pacotes.Alterar(pacote)
        Assert.Equal({3.5D, 2D}, {bllCP_Pacotes.Ficha(1, "A", 2).Peso, bllCP_Pacotes.Ficha(1, "A", 1).Peso})

        bllCP_Pacotes.Eliminar(1, "A", 1)
        Assert.Null(bllCP_Pacotes.Ficha(1, "A", 1))
        Assert.Equal("Discos", bllCP_Pacotes.Lista(1, "A").Single().Descricao)
        Assert.Empty(bllCP_Pacotes.Lista(2, "A"))
    End Sub

    <Fact>
    Public Sub R17_MaintainBranches()
        Dim lis As New Filial With {.Filial = "LIS", .Nome = "Lisboa", .Morada = New clsMorada With {.Nome = "Sede", .Cidade = "Lisboa"}}
        Filiais.Inserir(lis)
        Filiais.Inserir(New Filial With {.Filial = "OPO", .Nome = "Porto"})
        Assert.Equal({"LIS", "OPO"}, Filiais.Lista().Select(Function(f) f.Filial).ToArray())
        Assert.Equal("Sede", Filiais.Ficha("LIS").Morada.Nome)
        Assert.Null(Filiais.Ficha("OPO").Morada)

        lis.Nome = "Lisboa Sede"
        lis.Morada.Cidade = "Loures"
        lis.Centro = New clsMorada With {.Nome = "Centro", .Cidade = "Alverca"}
        Filiais.Alterar(lis)
        Dim ficha = Filiais.Ficha("LIS")
        Assert.Equal({"Lisboa Sede", "Loures", "Alverca"}, {ficha.Nome, ficha.Morada.Cidade, ficha.Centro.Cidade})

        Filiais.Eliminar("OPO")
        Assert.Null(Filiais.Ficha("OPO"))
    End Sub

    <Fact>
    Public Sub R18_MaintainRoutes()
        Rotas.Gravar(New Rota With {.Rota = "R1", .Descricao = "Centro", .Tipo = RotaTipos.Entrega, .Filial = "LIS"})
        Rotas.Gravar(New Rota With {.Rota = "R2", .Descricao = "Norte", .Tipo = RotaTipos.Entrega, .Filial = "OPO"})
        Rotas.Gravar(New Rota With {.Rota = "R3", .Descricao = "Recolhas", .Tipo = RotaTipos.Recolha, .Filial = "LIS"})
        Rotas.Gravar(New Rota With {.Rota = "R1", .Descricao = "Baixa", .Tipo = RotaTipos.Entrega, .Filial = "LIS"})
        Assert.Equal({"R1", "R2", "R3"}, Rotas.Lista().Select(Function(r) r.Rota).ToArray())
        Assert.Equal({"R1", "R2"}, Rotas.Lista(RotaTipos.Entrega).Select(Function(r) r.Rota).ToArray())
        Assert.Equal("Baixa", Rotas.Lista(RotaTipos.Entrega, "LIS").Single().Descricao)
        Assert.Equal(RotaTipos.Recolha, Rotas.Ficha("R3").Tipo)

        Rotas.Eliminar("R3")
        Assert.Null(Rotas.Ficha("R3"))
    End Sub

    <Fact>
    Public Sub R19_ExchangeRoutingData()
        Dim antes = Now.AddSeconds(-1)
        Routing.Inserir(New List(Of TransportaRouting) From {
            New TransportaRouting With {.Pais = "PT", .CodigoPostal = "1000-001", .Agencia = "LIS", .Rota = "R1"},
            New TransportaRouting With {.Pais = "PT", .CodigoPostal = "4000-001", .Agencia = "OPO", .Rota = "R2"}})
        Routing.Inserir(New List(Of TransportaRouting) From {New TransportaRouting With {.Pais = "PT", .CodigoPostal = "1000-001", .Agencia = "LIS", .Rota = "R9"}})
        Routing.Inserir(New List(Of TransportaObjectTracking) From {New TransportaObjectTracking With {.CartaPorte = "A1", .Estado = "ENT", .Data = Now}})
        Assert.Equal({"R9", "R2"}, Routing.ListaAtualizacaoRouting(antes).Select(Function(r) r.Rota).ToArray())
        Assert.Empty(Routing.ListaAtualizacaoRouting(Now.AddMinutes(1)))

        Sql("INSERT INTO EnvialiaAgencias VALUES ('A1', 'Madrid', '2024-01-01 00:00:00'), ('A2', 'Vigo', '2024-03-01 00:00:00');" &
            "INSERT INTO EnvialiaCodigosPostaisAgencias VALUES ('28001', 'A1', '2024-01-01 00:00:00'), ('36201', 'A2', '2024-03-01 00:00:00')")
        Assert.Equal("A2", Routing.ListaAtualizacaoEnvialiaAgencias(New Date(2024, 2, 1)).Single().Agencia)
        Assert.Equal("36201", Routing.ListaAtualizacaoEnvialiaCodigosPostaisAgencias(New Date(2024, 2, 1)).Single().CodigoPostal)
    End Sub

    <Fact>
    Public Sub R20_CollectPODsAndDACs()
        Dim ids = {Guid.NewGuid(), Guid.NewGuid()}
        Sql($"INSERT INTO TalnoNixPODs VALUES ('{ids(0)}', 'A1', '2024-01-01 10:00:00', 'Ana'), ('{ids(1)}', 'A2', '2024-01-02 10:00:00', 'Rui');" &
            $"INSERT INTO TalnoNixDACs VALUES ('{ids(0)}', 'A1', '2024-01-01 10:00:00'), ('{ids(1)}', 'A2', '2024-01-02 10:00:00')")
        Assert.Equal(ids, Routing.getPODs().Select(Function(p) p.ID).ToArray())
        Assert.Equal(ids, DACs.getDACs().Select(Function(d) d.ID).ToArray())

        Routing.deletePods(New List(Of Guid) From {ids(0)})
        DACs.deleteDACs(New List(Of Guid) From {ids(1)})
        Assert.Equal("A2", Routing.getPODs().Single().CartaPorte)
        Assert.Equal("A1", DACs.getDACs().Single().CartaPorte)
    End Sub

    <Fact>
    Public Sub R21_RecordFuelSurcharges()
        Dim taxas = Function(valor As Decimal) New List(Of TaxaCombustivel) From {
            New TaxaCombustivel With {.Servico = "EXP", .Taxa = valor}, New TaxaCombustivel With {.Servico = "UPS", .Taxa = valor + 1}}
        Dim mes = New Date(Today.Year, Today.Month, 1)
        TaxasCombustivel.Inserir(mes.AddMonths(-1), taxas(5), "op", 1.5D)
        TaxasCombustivel.Inserir(mes.AddDays(1), taxas(7), "op", 1.7D)
        Assert.Equal(4, TaxasCombustivel.Lista().Count)
        Assert.Equal({7D, 8D}, TaxasCombustivel.getUltimasTaxasCombustivelData().Select(Function(t) t.Taxa).ToArray())
        Assert.Equal({5D, 6D}, TaxasCombustivel.getTaxasCombustivelData(Nothing).Select(Function(t) t.Taxa).ToArray())
        Assert.Equal({7D, 8D}, TaxasCombustivel.getTaxasCombustivelData(mes.AddDays(20)).Select(Function(t) t.Taxa).ToArray())
        Assert.Equal({mes.AddDays(1), mes.AddMonths(-1)}, TaxasCombustivel.getTaxasCombustivelDatas().Select(Function(d) d.Data).ToArray())

        Dim referencia = TaxasCombustivel.getTaxasCombustiveleReferenciaGasoleoData(mes)
        Assert.Equal(1.5D, referencia.ValorGasoleoReferencia)
        Assert.Equal(2, referencia.Taxas.Count)
        Assert.Equal(1.7D, TaxasCombustivel.getUltimasTaxasCombustiveleReferenciaGasoleoData().ValorGasoleoReferencia)
        Assert.Null(TaxasCombustivel.getTaxasCombustiveleReferenciaGasoleoData(mes.AddYears(-1)))

        TaxasCombustivel.Eliminar(mes.AddDays(1), "op")
        Assert.Equal({5D, 6D}, TaxasCombustivel.getUltimasTaxasCombustivelData().Select(Function(t) t.Taxa).ToArray())
    End Sub

    <Fact>
    Public Sub R22_MaintainWeightSteps()
        bllPesos.Inserir(New clsPesos With {.Servico = "EXP", .Pacote = "CX", .Peso = 1, .Descricao = "Até 1 kg"})
        bllPesos.Inserir(New clsPesos With {.Servico = "EXP", .Pacote = "CX", .Peso = 2.5D, .Descricao = "Até 2 kg"})
        bllPesos.Alterar(New clsPesos With {.Servico = "EXP", .Pacote = "CX", .Peso = 2.5D, .Descricao = "Até 2,5 kg"})
        Assert.Equal({1D, 2.5D}, bllPesos.Lista().Select(Function(p) p.Peso).ToArray())
        Assert.Equal("Até 2,5 kg", bllPesos.Ficha("EXP", "CX", 2.5D).Descricao)
        bllPesos.Eliminar("EXP", "CX", 1)
        Assert.Null(bllPesos.Ficha("EXP", "CX", 1))
    End Sub

    <Fact>
    Public Sub R23_MaintainVATRules()
        bllRegras_Iva.Inserir(New clsRegras_Iva With {.Codigo = "N"c, .Descricao = "Normal", .Taxa = 23})
        bllRegras_Iva.Inserir(New clsRegras_Iva With {.Codigo = "I"c, .Descricao = "Isento", .Taxa = 0})
        bllRegras_Iva.Alterar(New clsRegras_Iva With {.Codigo = "N"c, .Descricao = "Normal", .Taxa = 22})
        Assert.Equal({"I"c, "N"c}, bllRegras_Iva.Lista().Select(Function(r) r.Codigo).ToArray())
        Assert.Equal(22D, bllRegras_Iva.Ficha("N"c).Taxa)
        bllRegras_Iva.Eliminar("I"c)
        Assert.Null(bllRegras_Iva.Ficha("I"c))
    End Sub

    <Fact>
    Public Sub R24_MaintainServiceTypes()
        bllTipo_Servico.Inserir(New clsTipo_Servico With {.Tipo = "N"c, .Descricao = "Nacional"})
        bllTipo_Servico.Inserir(New clsTipo_Servico With {.Tipo = "I"c, .Descricao = "Internacional"})
        bllTipo_Servico.Alterar(New clsTipo_Servico With {.Tipo = "N"c, .Descricao = "Continente"})
        Assert.Equal({"I"c, "N"c}, bllTipo_Servico.Lista().Select(Function(t) t.Tipo).ToArray())
        Assert.Equal("Continente", CStr(bllTipo_Servico.Lista_2().Rows(1)("Descricao")))
        bllTipo_Servico.Eliminar("I"c)
        Assert.Null(bllTipo_Servico.Ficha("I"c))
        Assert.Equal("Continente", bllTipo_Servico.Ficha("N"c).Descricao)
    End Sub

    <Fact>
    Public Sub R25_MaintainPackageTypes()
        bllTipos_Pacote.Inserir(New clsTipos_Pacote With {.Pacote = "ENV", .Descricao = "Envelope"})
        bllTipos_Pacote.Inserir(New clsTipos_Pacote With {.Pacote = "CX", .Descricao = "Caixa"})
        bllTipos_Pacote.Alterar(New clsTipos_Pacote With {.Pacote = "CX", .Descricao = "Caixa grande"})
        Assert.Equal({"CX", "ENV"}, bllTipos_Pacote.Lista().Select(Function(t) t.Pacote).ToArray())
        Assert.Equal("Caixa grande", CStr(bllTipos_Pacote.Lista_2().Rows(0)("Descricao")))
        bllTipos_Pacote.Eliminar("ENV")
        Assert.Null(bllTipos_Pacote.Ficha("ENV"))
        Assert.Equal("Caixa grande", bllTipos_Pacote.Ficha("CX").Descricao)
    End Sub

    <Fact>
    Public Sub R26_MaintainRecipientTypes()
        bllTiposDestinatario.Inserir(New clsTiposDestinatario With {.TipoDestinatario = "E"c, .Descricao = "Empresa"})
        bllTiposDestinatario.Inserir(New clsTiposDestinatario With {.TipoDestinatario = "P"c, .Descricao = "Particular"})
        bllTiposDestinatario.Alterar(New clsTiposDestinatario With {.TipoDestinatario = "P"c, .Descricao = "Pessoa"})
        Assert.Equal({"Empresa", "Pessoa"}, bllTiposDestinatario.Lista().Select(Function(t) t.Descricao).ToArray())
        bllTiposDestinatario.Eliminar("E"c)
        Assert.Null(bllTiposDestinatario.Ficha("E"c))
        Assert.Equal("Pessoa", bllTiposDestinatario.Ficha("P"c).Descricao)
    End Sub

    <Fact>
    Public Sub R27_SetPackageTypesAServiceAllows()
        For Each p In {"CX", "ENV", "PAL"}
            bllTipos_Pacote.Inserir(New clsTipos_Pacote With {.Pacote = p, .Descricao = p})
        Next
        bllServico_Pacotes.Inserir(New clsServico_Pacotes With {.Servico = "EXP", .Pacotes = "CX", .Ativo = True})
        bllServico_Pacotes.Inserir(New clsServico_Pacotes With {.Servico = "EXP", .Pacotes = "ENV", .Ativo = True})
        bllServico_Pacotes.Inserir(New clsServico_Pacotes With {.Servico = "UPS", .Pacotes = "PAL", .Ativo = True})
        bllServico_Pacotes.Alterar(New clsServico_Pacotes With {.Servico = "EXP", .Pacotes = "ENV", .Ativo = False})
        Assert.Equal(3, bllServico_Pacotes.Lista().Count)
        Assert.False(bllServico_Pacotes.Ficha("EXP", "ENV").Ativo)
        Assert.Equal({"CX:True", "ENV:False", "PAL:False"}, bllServico_Pacotes.ListaCompleta("EXP").Select(Function(s) $"{s.Pacotes}:{s.Ativo}").ToArray())

        bllServico_Pacotes.Eliminar("EXP", "CX")
        Assert.Null(bllServico_Pacotes.Ficha("EXP", "CX"))
    End Sub

    <Fact>
    Public Sub R28_MaintainDocumentSeries()
        bllSeries.Inserir(New clsSeries With {.Serie = "A", .Descricao = "Cartas de porte"})
        bllSeries.Inserir(New clsSeries With {.Serie = "B", .Descricao = "Recolhas"})
        bllSeries.Alterar(New clsSeries With {.Serie = "B", .Descricao = "Devoluções"})
        Assert.Equal({"A", "B"}, bllSeries.Lista().Select(Function(s) s.Serie).ToArray())
        Assert.Equal("Devoluções", bllSeries.Ficha("B").Descricao)
        bllSeries.Eliminar("A")
        Assert.Null(bllSeries.Ficha("A"))
    End Sub

    <Fact>
    Public Sub R29_MaintainStaffRoles()
        bllCargos.Inserir(New clsCargos With {.Cargo = "EST", .Descricao = "Estafeta"})
        bllCargos.Inserir(New clsCargos With {.Cargo = "ADM", .Descricao = "Administrativo"})
        Assert.Equal({"ADM", "EST"}, bllCargos.Lista().Select(Function(c) c.Cargo).ToArray())

        bllCargos.Alterar(New clsCargos With {.Cargo = "EST", .Descricao = "Motorista"})
        Assert.Equal("Motorista", bllCargos.Ficha("EST").Descricao)

        bllCargos.Eliminar("ADM")
        Assert.Null(bllCargos.Ficha("ADM"))
        Assert.Single(bllCargos.Lista())
    End Sub

    <Fact>
    Public Sub R31_MaintainConfiguration()
        bllConfiguracao.Inserir(New clsParametros With {.PastaAnexos = "/dados/anexos", .PastaTabelas = "/dados/tabelas"})
        bllConfiguracao.Inserir(New clsConfiguracao With {.Propriedade = "ServicoInterno", .Valor = "EXP"})
        Assert.Equal({"PastaAnexos", "PastaTabelas", "ServicoInterno"}, bllConfiguracao.Lista().Select(Function(c) c.Propriedade).ToArray())
        Assert.Equal("/dados/tabelas", bllConfiguracao.Parametros().PastaTabelas)

        bllConfiguracao.Alterar(New clsConfiguracao With {.Propriedade = "PastaAnexos", .Valor = "/novo/anexos"})
        bllConfiguracao.Inserir(New clsParametros With {.PastaAnexos = "/novo/anexos", .PastaTabelas = "/novo/tabelas"})
        Assert.Equal({"/novo/anexos", "/novo/tabelas"}, {bllConfiguracao.Parametros().PastaAnexos, bllConfiguracao.Parametros().PastaTabelas})
        Assert.Equal("EXP", bllConfiguracao.Ficha("ServicoInterno").Valor)

        bllConfiguracao.Eliminar("ServicoInterno")
        Assert.Null(bllConfiguracao.Ficha("ServicoInterno"))
    End Sub

    <Fact>
    Public Sub R32_ReadLookupLists()
        Sql("INSERT INTO Feriados VALUES ('2024-12-25 00:00:00', 'Natal'), ('2024-01-01 00:00:00', 'Ano Novo');" &
            "INSERT INTO MetodosPagamento VALUES ('MB', 'Multibanco'), ('NUM', 'Numerário');" &
            "INSERT INTO Opcoes VALUES ('SMS', 'Aviso por SMS'), ('EMAIL', 'Aviso por e-mail');" &
            "INSERT INTO ContactoFuncoes VALUES ('FIN', 'Financeiro'), ('LOG', 'Logística');" &
            $"INSERT INTO Comerciais VALUES ('{Guid.NewGuid()}', 'Rui'), ('{Guid.NewGuid()}', 'Ana');" &
            "INSERT INTO UPS_Contas VALUES ('1A559W', 'Lisboa'), ('Y6W565', 'Porto');" &
            "INSERT INTO DataBaseFichas VALUES (7, 'Transportes_Lisboa'), (8, 'Transportes_Porto')")
        Assert.Equal(New Date(2024, 1, 1), Feriados.Lista().First().Data)
        Assert.Equal({"MB", "NUM"}, MetodosPagamento.Lista().Select(Function(m) m.Codigo).ToArray())
        Assert.Equal({"EMAIL", "SMS"}, Opcoes.Lista().Select(Function(o) o.Opcao).ToArray())
        Assert.Equal({"FIN", "LOG"}, ContactoFuncoes.Lista().Select(Function(c) c.Funcao).ToArray())
        Assert.Equal({"Ana", "Rui"}, Comerciais.Lista().Select(Function(c) c.Nome).ToArray())
        Assert.Equal({"1A559W", "Y6W565"}, UPS_Conversoes.Lista().Select(Function(c) c.Conta).ToArray())
        Assert.Equal(2, DataBaseFichas.Lista().Count)
        Assert.Equal("Transportes_Lisboa", DataBaseFichas.Ficha("007").BaseDados)
        Assert.Null(DataBaseFichas.Ficha("9"))
    End Sub

    <Fact>
    Public Sub R33_ReadAnOperatorsAuditLog()
        Dim inicio = Now.AddMinutes(-1)
        TaxasCombustivel.Inserir(Today, New List(Of TaxaCombustivel), "ana", 1.6D)
        TaxasCombustivel.Inserir(Today.AddDays(1), New List(Of TaxaCombustivel), "rui", 1.6D)
        TaxasCombustivel.Eliminar(Today, "ana")
        Dim linhas = Logs.getOperadorLogs("ana", inicio, Now.AddMinutes(1))
        Assert.Equal(2, linhas.Count)
        Assert.All(linhas, Sub(l) Assert.Equal("ana", l.Operador))
        Assert.StartsWith("Eliminou", linhas(1).Descricao)
        Assert.Empty(Logs.getOperadorLogs("ana", inicio.AddDays(-2), inicio))
    End Sub

    <Fact>
    Public Sub Validations_RejectIncompleteRecordsAndStoreNothing()
        Dim ex = Assert.Throws(Of Exception)(Sub() Zonas.Inserir(New Zona))
        Assert.Contains("código da zona", ex.Message)
        Assert.Contains("nome da zona", ex.Message)
        Assert.Throws(Of Exception)(Sub() Zonas.Alterar(New Zona With {.Zona = "Z1"}))
        Assert.Empty(Zonas.Lista())

        ex = Assert.Throws(Of Exception)(Sub() Filiais.Inserir(New Filial With {.Nome = "Lisboa"}))
        Assert.Equal("Tem de preencher o código da filial." & vbCrLf, ex.Message)
        Assert.Throws(Of Exception)(Sub() Filiais.Alterar(New Filial With {.Filial = "LIS"}))
        Assert.Empty(Filiais.Lista())

        ex = Assert.Throws(Of Exception)(Sub() bllMoradas.Inserir(New clsMorada With {.Nome = "Loja", .Morada1 = "Rua", .CodigoPostal = "10001", .Cidade = "NY", .Pais = "US"}))
        Assert.Equal("Tem de escolher o estado." & Environment.NewLine, ex.Message)
        Dim mensagem = Assert.Throws(Of Exception)(Function() bllMoradas.Valida(New clsMorada)).Message
        Assert.Equal(5, mensagem.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.Throws(Of Exception)(Function() bllMoradas.Valida(Nothing))
        Assert.Empty(bllMoradas.Lista())

        Dim endereco = NovoEndereco("X", "ca")
        endereco.Telefone = ""
        ex = Assert.Throws(Of Exception)(Sub() bllEnderecos.Inserir(endereco))
        Assert.Equal({"Tem de especificar o telefone", "Tem de especificar o estado"}, ex.Message.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries))
        Assert.Throws(Of Exception)(Sub() bllEnderecos.Eliminar(""))
        Assert.Throws(Of Exception)(Sub() bllEnderecos.Eliminar(Guid.NewGuid().ToString(), ""))
        Assert.Throws(Of Exception)(Sub() bllEnderecos.Eliminar_Todos(""))
        Assert.Empty(bllEnderecos.Lista("C1"))

        Dim pedido = NovoPedido("ABC00001")
        pedido.MoradaDestinatario = Nothing
        Assert.Equal("Morada do destinatário inválida", Assert.Throws(Of Exception)(Sub() PedidosCartaPorte.Inserir(pedido)).Message)
        Assert.True(PedidosCartaPorte.Valida(NovoPedido("ABC00002")))
        Assert.Empty(PedidosCartaPorte.ListaPendentes())
    End Sub

End Class
