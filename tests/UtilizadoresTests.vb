Public Class UtilizadoresTests
    Inherits BaseDados

#Region "Ajudas"

    Private Shared Function Cliente(codigo As String, Optional nome As String = Nothing, Optional cargo As String = "Cliente") As clsUtilizadores
        Dim u As New clsUtilizadores With {.Username = codigo, .Password = "pw", .Nome = If(nome, "Cliente " & codigo), .Cargo = cargo, .Filial = "LIS",
            .Particular = False, .Email = codigo.ToLower() & "@x.pt"}
        bllUtilizadores.Inserir(u)
        Return u
    End Function

    Private Shared Sub Servico(codigo As String, Optional ativo As Boolean = True)
        bllServicos.Inserir(New clsServicos With {.Servico = codigo, .Descricao = "Serviço " & codigo, .Empresa = "UPS", .Ativo = ativo,
                            .ModoFaturacao = "P", .Conversao = 0.0002D})
    End Sub

    Private Shared Sub TabelaCliente(codigo As String, servico As String, ParamArray precos As Decimal())
        Dim pesos = Enumerable.Range(0, precos.Length \ 2).Select(Function(i) New ServicoPrecoPeso With {.Zona = "Z1", .Pacote = "CX", .Peso = precos(2 * i), .Preco = precos(2 * i + 1)}).ToList()
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = codigo, .Servico = servico, .Pesos = pesos}, "op")
    End Sub

    Private Shared Sub PrecoGeral(servico As String, peso As Decimal, preco As Decimal)
        bllZonas_Precos.Inserir(New clsZonas_Precos With {.Servico = servico, .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Peso = peso, .Preco = preco})
    End Sub

    ''' <summary>The (base64) body of an e-mail written to the pickup folder.</summary>
    Private Shared Function Corpo(eml As String) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(eml.Substring(eml.IndexOf(vbCrLf & vbCrLf)).Replace(vbCrLf, "")))
    End Function

    Private Shared Function Dia(d As eDiasRecolha, ini As Integer, fim As Integer, Optional ini2 As Integer? = Nothing, Optional fim2 As Integer? = Nothing) As DiaRecolha
        Dim h = Function(x As Integer?) If(x.HasValue, New Date?(Date.Today.AddHours(x.Value)), Nothing)
        Return New DiaRecolha With {.Dia = d, .DataInicial = Date.Today.AddHours(ini), .DataFinal = Date.Today.AddHours(fim), .DataInicial2 = h(ini2), .DataFinal2 = h(fim2)}
    End Function

#End Region

    <Fact>
    Public Sub U1_LogIn()
        Dim c1 = Cliente("C1")
        c1.UPS_Conta = "ABC" : c1.Desconto_Taxa_Combustivel = 5 : c1.Conta_Faturacao = "C1"
        bllUtilizadores.Alterar(c1, "op")
        Dim c2 = Cliente("C2")
        c2.EnvioMassivo = True
        bllUtilizadores.Alterar(c2, "op")

        Assert.Equal("C1", bllUtilizadores.Login("C1", "pw", "Web", "2.0").Username)
        Assert.Null(bllUtilizadores.Login("C1", "errada"))
        Dim externo = bllUtilizadores.LoginExterno("C1", "pw")
        Assert.Null(externo.UPS_Conta)
        Assert.Null(externo.Conta_Faturacao)
        Assert.Equal(0D, externo.Desconto_Taxa_Combustivel)
        Assert.Null(bllUtilizadores.LoginExternoMassivo("C1", "pw"))
        Assert.Null(bllUtilizadores.LoginExternoMassivo("C2", "pw").UPS_Conta)
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM Logins WHERE Utilizador = 'C1' AND Aplicacao = 'Web' AND Versao = '2.0'"))
        Assert.Equal(3L, Sql("SELECT COUNT(*) FROM Logins"))
    End Sub

    <Fact>
    Public Sub U2_HoldTheSessionUserAndCheckPermissions()
        Sql("INSERT INTO PermissoesSistema VALUES (1, 'Faturar'), (2, 'Administrar')")
        Dim c = Cliente("C1")
        c.Permissoes = New List(Of PermissaoSistema) From {New PermissaoSistema With {.Permissao = 1}}
        c.AcessoNegadoCE = True
        bllUtilizadores.Alterar(c, "op")
        Cliente("C2")
        Try
            bllUtilizadores.UtilizadorAtual = bllUtilizadores.Login("C1", "pw")
            Assert.True(bllUtilizadores.TemPermisssao(1))
            Assert.False(bllUtilizadores.TemPermisssao(2))
        Finally
            bllUtilizadores.UtilizadorAtual = Nothing
        End Try
        Assert.False(bllUtilizadores.TemPermisssao(1))
        Assert.Equal({"Faturar", "Administrar"}, bllUtilizadores.getPermissoesSistema().Select(Function(p) p.Descricao))
        Assert.True(bllUtilizadores.verSeAcessoNegadoCE("C1"))
        Assert.False(bllUtilizadores.verSeAcessoNegadoCE("C2"))
    End Sub

    <Fact>
    Public Sub U3_ChangeOrResetAPassword()
        Cliente("C1")
        Assert.True(bllUtilizadores.Alterar_Password("C1", "pw", "nova"))
        Assert.False(bllUtilizadores.Alterar_Password("C1", "pw", "outra"))
        Assert.False(bllUtilizadores.Alterar_Password("X9", "nova", "outra"))
        Assert.NotNull(bllUtilizadores.Login("C1", "nova"))
        Assert.True(bllUtilizadores.Reset_Password("C1", "reposta"))
        Assert.False(bllUtilizadores.Reset_Password("X9", "reposta"))
        Assert.NotNull(bllUtilizadores.Login("C1", "reposta"))
        Assert.Equal("Tem de especificar a password antiga!", Assert.Throws(Of Exception)(Sub() bllUtilizadores.Alterar_Password("C1", "", "x")).Message)
        Assert.Equal("Tem de especificar a nova password!", Assert.Throws(Of Exception)(Sub() bllUtilizadores.Alterar_Password("C1", "x", Nothing)).Message)
        Assert.Equal("Tem de especificar o código de utilizador!", Assert.Throws(Of Exception)(Sub() bllUtilizadores.Alterar_Password("", "x", "y")).Message)
        Assert.Equal(BitConverter.ToString(Security.Cryptography.SHA1.HashData(Text.Encoding.Unicode.GetBytes("abc"))), bllUtilizadores.PasswordHash("abc"))
    End Sub

    <Fact>
    Public Sub U4_MaintainAClientOrStaffRecord()
        Dim c = New clsUtilizadores With {.Username = "C1", .Nome = "Alfa", .Cargo = "Cliente", .Particular = True,
            .DiasRecolha = New List(Of DiaRecolha) From {Dia(eDiasRecolha.Segunda, 9, 12, 14, 18)},
            .ContasTerceiros = New List(Of clsContaTerceiros) From {New clsContaTerceiros With {.Conta = "T1", .CodigoPostal = "1000", .Pais = "PT"}}}
        bllUtilizadores.Inserir(c)
        Cliente("E1", "Estafeta", "Estafeta")
        Dim ficha = bllUtilizadores.FichaCompleta("C1")
        Assert.Equal(("1A559W", "1A559W", 1S, 2S), (ficha.UPS_Conta, ficha.ContaTerceiros, ficha.PagamentoPortes, ficha.PagamentoDespesasAlfandegarias))
        Assert.Equal(Date.Today.AddHours(14), ficha.DiasRecolha.Single().DataInicial2.Value)
        Assert.Equal("T1", ficha.ContasTerceiros.Single().Conta)

        ficha.Nome = "Alfa Lda"
        bllUtilizadores.Alterar(ficha, "op")
        bllUtilizadores.GravarNotas("C1", "Cliente antigo", "op")
        bllUtilizadores.AlterarUtilizadorHoraLimiteRecolha("C1", Date.Today.AddHours(17), "op")
        ficha = bllUtilizadores.Ficha("C1")
        Assert.Equal(("Alfa Lda", "Cliente antigo", CType(Date.Today.AddHours(17), Date?)), (ficha.Nome, ficha.Notas, ficha.HoraLimiteRecolha))
        Assert.Equal({"C1", "E1"}, bllUtilizadores.Lista().Select(Function(u) u.Username))
        Assert.Equal(3L, Sql("SELECT COUNT(*) FROM Utilizadores_Log WHERE Utilizador = 'C1' AND Operador = 'op'"))

        bllUtilizadores.Eliminar("C1")
        Assert.Null(bllUtilizadores.FichaCompleta("C1"))
        Assert.Single(bllUtilizadores.Lista())
    End Sub

    <Fact>
    Public Sub Validar_RejectsInvalidClientRecords()
        Dim erro = Function(x As clsUtilizadores) Assert.Throws(Of Exception)(Sub() bllUtilizadores.Inserir(x)).Message
        Dim novo = Function() New clsUtilizadores With {.Username = "C1", .Particular = False}
        Assert.Equal("Tem de especificar se o cliente é empresarial ou particular.", erro(New clsUtilizadores With {.Username = "C1"}))
        Dim u = novo() : u.ContaSuspensa = True
        Assert.Equal("Tem de especificar o motivo da suspensão.", erro(u))
        u = novo() : u.EmailsValidacaoPackingList = "a@b.pt"
        Assert.Equal("Tem de especificar o modelo para o envio de mail de validação de PackingList.", erro(u))
        u = novo() : u.LogisticaModeloEmailValidacaoPackingList = "M1"
        Assert.Equal("Tem de especificar os email para o envio da validação de PackingList.", erro(u))
        For Each d In {Dia(eDiasRecolha.Terca, 12, 9), Dia(eDiasRecolha.Terca, 9, 12, 14), Dia(eDiasRecolha.Terca, 9, 12, 18, 14),
                       Dia(eDiasRecolha.Terca, 9, 12, 10, 18), Dia(eDiasRecolha.Terca, 9, 12, 8, 18)}
            u = novo() : u.DiasRecolha = New List(Of DiaRecolha) From {d}
            Assert.StartsWith("Terca: Horário", erro(u))
        Next
        Assert.Empty(bllUtilizadores.Lista())

        u = novo()
        u.DiasRecolha = New List(Of DiaRecolha) From {Dia(eDiasRecolha.Quarta, 9, 9, 12, 12), Dia(eDiasRecolha.Quinta, 9, 12, 9, 12)}
        u.SeguroNacionalData = Date.Today : u.SeguroInternacionalData = Date.Today : u.Desconto_Seguro_Internacional = 3
        bllUtilizadores.Inserir(u)
        Dim ficha = bllUtilizadores.FichaCompleta("C1")
        Assert.Equal(2, ficha.DiasRecolha.Count)
        Assert.Null(ficha.SeguroNacionalData)
        Assert.Equal(Date.Today, ficha.SeguroInternacionalData.Value)
        ficha.ContaSuspensa = True
        Assert.Equal("Tem de especificar o motivo da suspensão.", Assert.Throws(Of Exception)(Sub() bllUtilizadores.Alterar(ficha, "op")).Message)
    End Sub

    <Fact>
    Public Sub U5_LetAClientConfirmTheirOwnDetails()
        Cliente("C1")
        Dim f As New clsUtilizadores With {.Username = "C1", .Nome = "Alfa", .Contacto = "Ana", .Telefone = "210000000", .Morada = "Rua A",
            .Pais = "PT", .Codigo_Postal = "1000-001", .Localidade = "Lisboa", .Email = ""}
        Assert.Equal("Tem de preencher o email.", Assert.Throws(Of Exception)(Sub() bllUtilizadores.ValidarFicha(f)).Message)
        f.Nome = Nothing
        Assert.Equal("Tem de preencher o nome.", Assert.Throws(Of Exception)(Sub() bllUtilizadores.ValidarFicha(f)).Message)
        Assert.Null(bllUtilizadores.Ficha("C1").FichaValidada)
        f.Nome = "Alfa" : f.Email = "alfa@x.pt"
        bllUtilizadores.ValidarFicha(f)
        Dim ficha = bllUtilizadores.Ficha("C1")
        Assert.Equal("Lisboa alfa@x.pt", ficha.Localidade & " " & ficha.Email)
        Assert.NotNull(ficha.FichaValidada)
    End Sub

    <Fact>
    Public Sub U6_DuplicateAClientAccount()
        Cliente("C1", "Alfa")
        For Each codigo In {"A", "B"}
            bllEnderecos.Inserir(New clsEnderecos With {.Cliente = "C1", .Codigo = codigo, .Nome = "Destino " & codigo, .Morada1 = "Rua", .CodigoPostal = "1000",
                                 .Cidade = "Lisboa", .Pais = "PT", .Telefone = "210000000"})
        Next
        Dim copia = bllUtilizadores.DuplicarConta("C1", "C1B", True)
        Assert.Equal("C1B", copia.Username)
        Assert.Equal("Alfa", bllUtilizadores.Ficha("C1B").Nome)
        Assert.Equal({"A", "B"}, bllEnderecos.Lista("C1B").Select(Function(e) e.Codigo).OrderBy(Function(x) x))
        bllUtilizadores.DuplicarConta("C1", "C1C", False)
        Assert.Empty(bllEnderecos.Lista("C1C"))
        bllUtilizadores.CopiarAgenda("C1", "C1C")
        Assert.Equal(2, bllEnderecos.Lista("C1C").Count)
    End Sub

    <Fact>
    Public Sub U7_FindAndListClientsStaffAndCouriers()
        Dim c1 = Cliente("C1", "Alfa Lda")
        c1.FaturacaoConsolidada = True
        bllUtilizadores.Alterar(c1, "op")
        Cliente("C2", "Beta SA")
        Cliente("E1", "Rui", "Estafeta")
        Dim e2 = Cliente("E2", "Zé", "Estafeta")
        e2.Ativo = False
        bllUtilizadores.Alterar(e2, "op")

        Assert.Equal("Alfa Lda", bllUtilizadores.Pesquisa_Nome("C1").Descricao)
        Assert.Equal("Beta SA", bllUtilizadores.Pesquisa_Nome_Conta_Faturacao("C2").Descricao)
        Assert.Equal({"C1"}, bllUtilizadores.PesquisaClientesNome("alfa").Select(Function(s) s.Codigo))
        Assert.Equal({"C1", "C2"}, bllUtilizadores.listaClientesSimples().Select(Function(s) s.Codigo))
        Assert.Equal({"C1", "C2"}, bllUtilizadores.ListaClientesFilia("LIS"))
        Assert.Equal({"C1"}, bllUtilizadores.getFaturacaoConsolidadeUsers())
        Assert.Equal({"E1"}, bllUtilizadores.ListaSimplesCargo("Estafeta", "LIS").Select(Function(s) s.Codigo))
        Assert.Equal({"E1"}, bllUtilizadores.ListaSimplesCargo2("Estafeta", "LIS").Select(Function(s) s.Username))
        Assert.Equal({"Todos", "Rui"}, bllUtilizadores.ListaSimplesCargo_Todos("Estafeta", "LIS").Select(Function(s) s.Nome))
        Assert.Equal({"E1"}, bllUtilizadores.ListaEstafetasAtivos().Select(Function(s) s.Username))
        Assert.Equal({"", "E1"}, bllUtilizadores.ListaEstafetasAtivosTodas().Select(Function(s) s.Username))
    End Sub

    <Fact>
    Public Sub U8_RecordWebSignUpRequests()
        bllRegisto_Clientes.Inserir(New clsRegisto_Clientes With {.ID = "R1", .Nome = "Alfa", .NIF = "500000001"})
        bllRegisto_Clientes.Inserir(New clsRegisto_Clientes With {.ID = "R2", .Nome = "Beta"})
        Dim r = bllRegisto_Clientes.Ficha("R2")
        r.Localidade = "Porto"
        bllRegisto_Clientes.Alterar(r)
        Assert.Equal("Porto", bllRegisto_Clientes.Ficha("R2").Localidade)
        bllRegisto_Clientes.Eliminar("R1")
        Assert.Equal({"R2"}, bllRegisto_Clientes.Lista().Select(Function(x) x.ID))
        Assert.True(bllRegisto_Clientes.Existe_Registos())
        bllRegisto_Clientes.Eliminar("R2")
        Assert.False(bllRegisto_Clientes.Existe_Registos())

        Entidades.Gravar(New Entidade With {.Codigo = "E1", .Nome = "Vip", .NIF = "500000009", .Particular = False, .VIP = True})
        Dim registo = Function(nif As String) New Entidade With {.Nome = "Gama", .NIF = nif, .Morada = New EntidadeMorada With {.Morada = New clsMorada With {
            .Contacto = "Ana", .Telefone = "220000000", .Morada1 = "Rua B", .Pais = "PT", .CodigoPostal = "4000", .Cidade = "Porto", .Email = "g@x.pt"}}}
        Assert.False(Entidades.InserirRegisto(registo("500000002")))
        Assert.True(Entidades.InserirRegisto(registo("500000009")))
        Assert.Equal({"Porto", "Porto"}, bllRegisto_Clientes.Lista().Select(Function(x) x.Localidade))
        Dim semCidade = registo("1")
        semCidade.Morada.Morada.Cidade = ""
        Assert.Equal("Tem de preencher o localidade.", Assert.Throws(Of Exception)(Function() Entidades.InserirRegisto(semCidade)).Message)
        Assert.Equal("Tem de preencher a morada.", Assert.Throws(Of Exception)(Function() Entidades.InserirRegisto(New Entidade With {.Nome = "X"})).Message)
    End Sub

    <Fact>
    Public Sub U9_ConvertASignUpOrProspectIntoAClient()
        bllRegisto_Clientes.Inserir(New clsRegisto_Clientes With {.ID = "R1", .Nome = "Alfa", .Email = "alfa@x.pt", .Localidade = "Lisboa"})
        bllUtilizadores.RegistarPedidoCliente("R1", "C9", "alfa@x.pt", "LIS", "Alfa", "op")
        Dim password = CStr(Sql("SELECT Password FROM Utilizadores WHERE Username = 'C9'"))
        Dim email = EmailsEnviados().Single()
        Assert.Contains("To: alfa@x.pt", email)
        Assert.Contains("Password: " & password, Corpo(email))
        Assert.Equal("Lisboa", bllUtilizadores.Login("C9", password).Localidade)
        Assert.False(bllRegisto_Clientes.Existe_Registos())

        Dim id = Guid.NewGuid()
        bllRegisto_Clientes.Inserir(New clsRegisto_Clientes With {.ID = id.ToString(), .Nome = "Beta", .Localidade = "Porto", .Particular = True})
        Entidades.ConverterRegisto(id, "E1", "POR")
        Dim e1 = Entidades.Ficha("E1")
        Assert.Equal((TiposEntidade.Prospecto, "POR", "Porto"), (e1.Tipo, e1.Filial, e1.Morada.Morada.Cidade))
        Assert.False(Entidades.ExistePedidoConversaoCliente())
        Entidades.PedidoConversaoCliente(e1.ID, "op")
        Assert.True(Entidades.ExistePedidoConversaoCliente())
        Assert.Equal("E1", CStr(Entidades.ListaPedidoConversaoCliente().Rows(0)("Codigo")))
        Entidades.ConverterCliente(e1.ID, "C10", "op")
        Assert.Equal(("Beta", "Porto", CType(e1.ID, Guid?)), (bllUtilizadores.Ficha("C10").Nome, bllUtilizadores.Ficha("C10").Localidade, bllUtilizadores.Ficha("C10").Entidade))
        Assert.Equal(TiposEntidade.Cliente, Entidades.Ficha(e1.ID).Tipo)
        Assert.False(Entidades.ExistePedidoConversaoCliente())
        Assert.Throws(Of Exception)(Sub() bllUtilizadores.RegistarPedidoCliente("R9", "C11", "x@x.pt", "LIS", "X", "op"))
    End Sub

    <Fact>
    Public Sub U10_MaintainAnEntityAndItsContacts()
        Sql("INSERT INTO MetodosEntrada VALUES ('WEB', 'Internet'), ('TEL', 'Telefone')")
        Dim e1 As New Entidade With {.Codigo = "E1", .Nome = "Alfa", .Particular = False, .Tipo = TiposEntidade.Cliente, .AreaNegocio = "Têxtil",
            .Situacao = "Ativa", .EnvioFaturaAutomaticaEmails = "a@x.pt;b@x.pt",
            .ContasExternas = New EntidadeContasExternas With {.UPSUser = "", .UPSPagamentoPortes = 2},
            .DiasRecolha = New List(Of DiaRecolha) From {Dia(eDiasRecolha.Sexta, 9, 12)},
            .Morada = New EntidadeMorada With {.Tipo = "Sede", .Descricao = "Sede", .Morada = New clsMorada With {.Cidade = "Lisboa", .Telefone = "210000000"}}}
        Entidades.Gravar(e1)
        Entidades.Gravar(New Entidade With {.Codigo = "E2", .Nome = "Beta", .Particular = True, .Tipo = TiposEntidade.Prospecto, .AreaNegocio = "Vinhos"})

        Dim ficha = Entidades.Ficha(e1.ID)
        Assert.Equal(("E1", "Lisboa", 1), (ficha.Codigo, ficha.Morada.Morada.Cidade, ficha.DiasRecolha.Count))
        Assert.Null(ficha.ContasExternas.UPSUser)
        Assert.Equal({"Alfa", "Beta"}, Entidades.Lista(Nothing).Select(Function(x) x.Nome))
        Assert.Equal({"E2"}, Entidades.Lista(TiposEntidade.Prospecto).Select(Function(x) x.Codigo))
        Assert.Equal("210000000", Entidades.ListaExtra(TiposEntidade.Cliente).Single().Telefone)
        Assert.Equal({"E1"}, Entidades.ListaEntidadesApoioCliente().Select(Function(x) x.Codigo))
        Assert.Equal({"Têxtil", "Vinhos"}, Entidades.AreasNegocio())
        Assert.Equal({"Ativa"}, Entidades.getListaSituacoes())
        Assert.Equal({"Internet", "Telefone"}, Entidades.getMetodosEntrada().Select(Function(m) m.Descricao))

        Dim armazem As New EntidadeMorada With {.Entidade = e1.ID, .Tipo = "Armazém", .Descricao = "Armazém", .Morada = New clsMorada With {.Cidade = "Sintra"}}
        Entidades.GravarMorada(armazem)
        Assert.Equal("Sintra", Entidades.getMorada(New EntidadeMorada With {.ID = armazem.ID}).Morada.Cidade)
        Assert.Equal(2, Entidades.Ficha("E1").Moradas.Count)
        Entidades.EliminarMorada(armazem)
        Assert.Null(Entidades.getMorada(armazem))
        Assert.Equal("Tem de especificar o tipo do contacto." & vbNewLine & "Tem de especificar uma descrição do contacto." & vbNewLine,
                     Assert.Throws(Of Exception)(Sub() Entidades.GravarMorada(New EntidadeMorada)).Message)

        Entidades.Eliminar(e1.ID, "op")
        Assert.Equal({"E2"}, Entidades.Lista(Nothing).Select(Function(x) x.Codigo))
        Assert.Equal(2, Entidades.ListaAtuaisEAntigos(Nothing).Count)
    End Sub

    <Fact>
    Public Sub Entidades_Validar_RejectsInvalidEntities()
        Dim erro = Function(x As Entidade) Assert.Throws(Of Exception)(Sub() Entidades.Gravar(x)).Message
        Assert.Equal("Tem de especificar o código." & vbNewLine & "Tem de especificar se o cliente é empresarial ou particular." & vbNewLine, erro(New Entidade))
        Dim nova = Function() New Entidade With {.Codigo = "E1", .Particular = True}
        Dim e = nova() : e.EnvioFaturaAutomaticaEmails = "a@x.pt;nao-e-email"
        Assert.Equal("O email 'nao-e-email' não é válido.", erro(e))
        e = nova() : e.DiasRecolha = New List(Of DiaRecolha) From {Dia(eDiasRecolha.Sabado, 9, 12, 10, 18)}
        Assert.Equal("Sabado: Horário alternativo inválido", erro(e))
        e = nova() : e.ContasExternas = New EntidadeContasExternas With {.UPSPagamentoPortes = 1}
        Assert.Equal("Tem de especificar a conta para o pagamento dos portes.", erro(e))
        e = nova() : e.ContasExternas = New EntidadeContasExternas With {.UPSUser = "u", .UPSPagamentoDespesasAlfandegarias = 1}
        Assert.Equal("Tem de especificar a conta para o pagamento das taxas alfandegárias.", erro(e))
        Assert.Empty(Entidades.ListaAtuaisEAntigos(Nothing))

        e.ContasExternas = New EntidadeContasExternas With {.UPSUser = "u", .UPSPass = "", .UPSPagamentoDespesasAlfandegarias = 2, .UPSPagamentoDespesasAlfandegariasConta = "X1"}
        Entidades.Gravar(e)
        Dim contas = Entidades.Ficha("E1").ContasExternas
        Assert.Equal("u", contas.UPSUser)
        Assert.Null(contas.UPSPass)
        Assert.Null(contas.UPSPagamentoDespesasAlfandegariasConta)
    End Sub

    <Fact>
    Public Sub U11_AttachFilesToAnEntity()
        Dim pasta = IO.Path.Combine(PastaEmails & "-anexos")
        Dim origem = IO.Path.GetTempFileName()
        Try
            Dim e1 As New Entidade With {.Codigo = "E1", .Particular = True}
            Entidades.Gravar(e1)
            bllConfiguracao.Inserir(New clsParametros With {.PastaTabelas = pasta})
            Assert.Equal("A pasta dos anexos não foi encontrada", Assert.Throws(Of Exception)(Sub() Entidades.InserirAnexo(New EntidadeAnexo With {.Entidade = e1.ID, .Caminho = origem})).Message)
            Assert.Equal("O ficheiro original não foi encontrado", Assert.Throws(Of Exception)(Sub() Entidades.InserirAnexo(New EntidadeAnexo With {.Entidade = e1.ID, .Caminho = origem & "x"})).Message)
            IO.Directory.CreateDirectory(pasta)
            IO.File.WriteAllText(origem, "contrato")
            Dim anexos = {New EntidadeAnexo With {.Entidade = e1.ID, .Caminho = origem}, New EntidadeAnexo With {.Entidade = e1.ID, .Caminho = origem}}
            For Each a In anexos
                Entidades.InserirAnexo(a)
            Next
            Assert.Equal(2, IO.Directory.GetFiles(pasta).Length)
            Assert.Equal("contrato", IO.File.ReadAllText(anexos(0).Caminho))
            Assert.Equal(IO.Path.GetFileName(origem), Entidades.Ficha(e1.ID).Anexos(0).Nome)
            Entidades.EliminarAnexo(anexos(0))
            Assert.False(IO.File.Exists(anexos(0).Caminho))
            Assert.Equal({anexos(1).Caminho}, Entidades.Ficha(e1.ID).Anexos.Select(Function(a) a.Caminho))
        Finally
            IO.File.Delete(origem)
            If IO.Directory.Exists(pasta) Then IO.Directory.Delete(pasta, True)
        End Try
    End Sub

    <Fact>
    Public Sub U12_MaintainAClientsPriceTables()
        Servico("S1") : Servico("S2")
        Sql("INSERT INTO CustosAdicionais VALUES ('COD', 'Cobrança', 2, 0)")
        bllZonas.Inserir(New clsZonas With {.Zona = "Z1", .Descricao = "Espanha", .TipoZona = "Importacao"})
        Dim tabela As New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "S1", .Desconto = 5,
            .Pesos = New List(Of ServicoPrecoPeso) From {New ServicoPrecoPeso With {.Zona = "Z1", .Pacote = "CX", .Peso = 5, .Preco = 10}},
            .PesosAdicionais = New List(Of ServicoPrecoPeso) From {New ServicoPrecoPeso With {.Zona = "Z1", .Pacote = "CX", .Preco = 1}},
            .CustosAdicionais = New List(Of clsCustosAdicionais) From {New clsCustosAdicionais With {.CustoAdicional = "COD", .Valor = 3}}}
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(tabela, "op")
        TabelaCliente("C1", "S2", 5, 20)
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "S3", .Ativo = False}, "op")

        Assert.Equal({"S1", "S2"}, bllUtilizadores.getTabelas("C1").Select(Function(t) t.Servico))
        Assert.Equal({"S3"}, bllUtilizadores.getTabelasInativas("C1").Select(Function(t) t.Servico))
        Dim lida = bllServicos.getServicoPesosECustosAdicionais("S1", "C1")
        Assert.Equal((5D, 10D, 1D, "Cobrança"), (lida.Desconto, lida.Pesos.Single().Preco, lida.PesosAdicionais.Single().Preco, lida.CustosAdicionais.Single().Descricao))
        Assert.True(bllUtilizadores.TemTabelaPrecos("C1", "S1"))
        Assert.False(bllUtilizadores.TemTabelaPrecos("C1", "S3"))
        Assert.Equal(3D, bllUtilizadores.ValorCustoAdicional("C1", "S1", "COD").Valor)
        bllServicos.AlterarCustoAdicionalValorTodosClientes("S1", "COD", 4, "op", 0.5D)
        Assert.Equal(0.5D, bllUtilizadores.ValorCustoAdicional("C1", "S1", "COD").ValorKg)

        bllServicos.CopiarTabelas("C1", "C2", New List(Of String) From {"S1", "S2"}, True, 10, 0, False, True, True, False, False, "op")
        Dim copia = bllServicos.getServicoPesosECustosAdicionais("S1", "C2")
        Assert.Equal((11D, 0D, 0, 1), (copia.Pesos.Single().Preco, copia.Desconto, copia.PesosAdicionais.Count, copia.CustosAdicionais.Count))
        Assert.Equal(22D, bllServicos.getServicoPesosECustosAdicionais("S2", "C2").Pesos.Single().Preco)

        bllUtilizadores.EliminarTabelas("C1", "S1", "op")
        Assert.Equal({"S2"}, bllUtilizadores.getTabelas("C1").Select(Function(t) t.Servico))
        Assert.Null(bllUtilizadores.ValorCustoAdicional("C1", "S1", "COD"))
        bllUtilizadores.EliminarTabelasTodas("C1", "op")
        Assert.Empty(bllUtilizadores.getTabelas("C1"))
        Assert.Empty(bllUtilizadores.getTabelasInativas("C1"))
        Assert.Equal(2, bllUtilizadores.getTabelas("C2").Count)
        Assert.True(CType(bllUtilizadores.getTabelaHistorico(), DataTable).Rows.Count >= 6)
    End Sub

    <Fact>
    Public Sub U13_MaintainAnEntitysPriceTables()
        Servico("S1") : Servico("S2")
        For Each s In {"S1", "S2"}
            bllServicos.gravarServicoEntidadePesosECustosAdicionaisPrecos(New EntidadeServicoPrecos With {.Cliente = "E1", .Servico = s,
                .Pesos = New List(Of ServicoPrecoPeso) From {New ServicoPrecoPeso With {.Zona = "Z1", .Pacote = "CX", .Peso = 5, .Preco = 7}}}, "op")
        Next
        Assert.Equal({"S1", "S2"}, Entidades.getTabelas("E1").Select(Function(t) t.Servico))
        Assert.Equal(7D, Entidades.getServicoPesosECustosAdicionaisEntidade("S2", "E1").Pesos.Single().Preco)
        Assert.Empty(bllUtilizadores.getTabelas("E1"))
        Entidades.EliminarTabelasEntidade("E1", "S1", "op")
        Assert.Equal({"S2"}, Entidades.getTabelas("E1").Select(Function(t) t.Servico))
        Assert.Null(Entidades.getServicoPesosECustosAdicionaisEntidade("S1", "E1"))
    End Sub

    <Fact>
    Public Sub U14_PrintAPriceTableAndLogTheEmailedCopy()
        Servico("S1") : Servico("S2")
        PrecoGeral("S2", 5, 9)
        TabelaCliente("C1", "S1", 5, 10, 10, 15)
        Dim pdf = bllServicos.ImprimirTabela("C1", New List(Of String) From {"S1", "S2"}, "CX", False).PDF
        Dim texto = Text.Encoding.Latin1.GetString(pdf)
        Assert.StartsWith("%PDF", texto)
        Assert.Contains("15", texto)

        Dim id = Guid.NewGuid()
        bllUtilizadores.InserirHistoricoTabelasEmail(id, New SqlTypes.SqlBinary(pdf), "op", "C1", "c1@x.pt", "S1;S2")
        bllUtilizadores.InserirLog("C1", "c1@x.pt", "S1;S2", "op", id)
        Assert.Equal(CLng(pdf.Length), Sql("SELECT length(Documento) FROM Tabelas_Email_Historico WHERE ID = @p0", id.ToString()))
        Assert.Equal("S1;S2", CStr(Sql("SELECT Servicos FROM Tabelas_Email_Log WHERE ID_Documento = @p0 AND Cliente = 'C1'", id.ToString())))
    End Sub

    ''' <summary>S1 with the client's own table (5 kg 8, 10 kg 12), S2 on the general table (5 kg 10, 10 kg 15, 1/kg above), fuel 10%, COD 2.</summary>
    Private Sub Precario()
        Servico("S1") : Servico("S2")
        Cliente("C1")
        For Each s In {"S1", "S2"}
            bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = s, .Pais = "ES", .Cliente = "", .Zona = "Z1"})
        Next
        TabelaCliente("C1", "S1", 5, 8, 10, 12)
        TabelaCliente("C1", "S2")
        PrecoGeral("S2", 5, 10) : PrecoGeral("S2", 10, 15)
        bllZona_Preco_KG.Inserir(New clsZona_Preco_KG With {.Servico = "S2", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Preco = 1})
        TaxasCombustivel.Inserir(Date.Today.AddDays(-1), New List(Of TaxaCombustivel) From {
            New TaxaCombustivel With {.Servico = "S1", .Taxa = 10}, New TaxaCombustivel With {.Servico = "S2", .Taxa = 10}}, "op", 1.5D)
        Sql("INSERT INTO CustosAdicionais VALUES ('COD', 'Cobrança', 2, 0), ('DAC', 'Retorno', 1, 0)")
    End Sub

    <Fact>
    Public Sub U15_QuoteAPriceForAShipment()
        Precario()
        Dim pedido As New PedidoCotacao With {.Cliente = "C1", .PaisDestino = "ES", .PaisDestinoNome = "Espanha", .TipoPacote = "CX", .Volumes = 2, .Peso = 3,
            .Comprimento = 10, .Largura = 10, .Altura = 10, .COD = True, .CODValor = 50}
        Dim cotacoes = bllUtilizadores.PedirCotacao(pedido)
        Assert.Equal({"S1", "S2"}, cotacoes.Select(Function(c) c.Servico))
        Assert.Equal((Nothing, 6D, 12D, 1.2D, 13.2D, 15.2D), (cotacoes(0).TabelaGeral, cotacoes(0).PesoTaxavel, cotacoes(0).Valor, cotacoes(0).TaxaCombustivel, cotacoes(0).ValorFinal, cotacoes(0).ValorTotal))
        Assert.Equal(("*", 15D, 18.5D, "Cobrança"), (cotacoes(1).TabelaGeral, cotacoes(1).Valor, cotacoes(1).ValorTotal, cotacoes(1).Extras.Single().Descricao))

        Dim precos = bllServicos.ver_Precos("C1", "ES", "CX", 12, 30, 30, 30, 1)
        Assert.Equal("Não há preço para o peso.", CStr(precos.Rows(0)("Erros")))
        Assert.Equal((12D, 17D, 18.7D), (CDec(precos.Rows(1)("PesoTaxavel")), CDec(precos.Rows(1)("Valor")), CDec(precos.Rows(1)("ValorFinal"))))
        Assert.Equal("O serviço não serve o destino.", CStr(bllServicos.ver_Precos("C1", "FR", "CX", 1, 1, 1, 1, 1).Rows(0)("Erros")))

        Assert.Equal("Tem de indicar o email para onde de ser enviada a cotação.", Assert.Throws(Of Exception)(Sub() bllUtilizadores.EnviarPedirCotacao(pedido, cotacoes, "")).Message)
        Assert.Equal("Tem de indicar os valores da cotação.", Assert.Throws(Of Exception)(Sub() bllUtilizadores.EnviarPedirCotacao(pedido, Nothing, "x@x.pt")).Message)
        Try
            bllUtilizadores.UtilizadorAtual = bllUtilizadores.Login("C1", "pw")
            bllUtilizadores.EnviarPedirCotacao(pedido, cotacoes, "cliente@x.pt")
        Finally
            bllUtilizadores.UtilizadorAtual = Nothing
        End Try
        Dim email = EmailsEnviados().Single()
        Assert.Contains("cliente@x.pt", email)
        Assert.Contains("Cc: c1@x.pt", email)
        Assert.Contains("<td>2</td>" & vbLf & "            <td>3.00</td>" & vbLf & "            <td>6.00</td>", Corpo(email))
    End Sub

    <Fact>
    Public Sub U16_ShowAndAcceptTermsAndAlerts()
        Cliente("C1", "Alfa")
        Sql("INSERT INTO TermosEAlertas (Versao, Tipo, Texto, Data) VALUES ('T1', 'Termo', 'Termos v1', '2024-01-01'), ('A1', 'Alerta', 'Greve', '2024-02-01')")
        Assert.Equal("Termos v1", bllUtilizadores.getTermosAtivos("C1").Texto)
        Assert.Equal("Greve", bllUtilizadores.getAlertaAtivo("C1").Texto)
        Assert.False(CBool(bllUtilizadores.ValidarTermosAlertasAtivosClienteAceites("C1")))
        bllUtilizadores.AceitarTermos("C1")
        Assert.Null(bllUtilizadores.getTermosAtivos("C1"))
        bllUtilizadores.AceitarAlerta("C1")
        Assert.True(CBool(bllUtilizadores.ValidarTermosAlertasAtivosClienteAceites("C1")))

        Sql("INSERT INTO TermosEAlertas (Versao, Tipo, Texto, Data) VALUES ('T2', 'Termo', 'Termos v2', '2024-03-01')")
        Assert.Equal({"T2"}, bllUtilizadores.getTermosEAlertaAtivos("C1").Select(Function(t) t.Versao))
        bllUtilizadores.AceitarTermoEAlerta("C1", "T2", "1")
        Assert.Empty(bllUtilizadores.getTermosEAlertaAtivos("C1"))
        Dim ficha = bllUtilizadores.FichaTermosEAlertas("C1")
        Assert.Equal({"T1", "A1", "T2"}, ficha.TermosEAlertas.Select(Function(t) t.Versao))
        Dim pdf = Text.Encoding.Latin1.GetString(bllUtilizadores.GerarAceitacaoTermosEAlertas(ficha.TermosEAlertas.Last()).PDF)
        Assert.Contains("Termos v2", pdf)
    End Sub

    <Fact>
    Public Sub U17_RecordClientSurveyAnswers()
        bllUtilizadores.RegistarResposta("C1", "Satisfeito")
        bllUtilizadores.RegistarResposta("C1", "Recomendaria")
        bllUtilizadores.RegistarResposta("C2", "Não")
        Assert.Equal({"Satisfeito", "Recomendaria"}, bllUtilizadores.GetSeClienteResposta("C1").Select(Function(r) r.Resposta))
    End Sub

    <Fact>
    Public Sub U18_ShowAClientsWaybillAndPickupHistory()
        For Each cp In {(1, "2024-05-02", "C1"), (2, "2024-05-20", "C1"), (3, "2024-06-15", "C1"), (4, "2024-05-03", "C2")}
            Sql("INSERT INTO Cartas_Porte (ID, Serie, Carta_Porte, Data, Cliente, Servico, NomeDestinatario, Total_Kgs, Estado) VALUES (@p0, 'A', @p1, @p2, @p3, 'S1', 'Dest', 2.5, 'N')",
                Guid.NewGuid().ToString(), cp.Item1, cp.Item2 & " 10:00:00", cp.Item3)
            Sql("INSERT INTO Recolhas (ID, Numero, Cliente, DataRecolhaPedida) VALUES (@p0, @p1, @p2, @p3)", Guid.NewGuid().ToString(), "R" & cp.Item1, cp.Item3, cp.Item2 & " 09:00:00")
        Next
        Sql("INSERT INTO CP_Pacotes (Serie, Carta_Porte, Id_Pacote) VALUES ('A', 1, 1), ('A', 1, 2)")
        Dim de = New Date(2024, 5, 1), ate = New Date(2024, 5, 31)
        Assert.Equal(2, bllUtilizadores.getHistoricoCartasPorte("C1", de, ate).Rows.Count)
        Dim historico = bllUtilizadores.getHistoricoCartasPorte2("C1", de, ate)
        Assert.Equal((2, 2.5D), (historico(0).Volumes, historico(0).Peso))
        Assert.Equal({"R1", "R2"}, bllUtilizadores.getHistoricoRecolhas("C1", de, ate).AsEnumerable().Select(Function(r) r.Field(Of String)("Numero")))
    End Sub

    <Fact>
    Public Sub U19_WarnAboutAnExtendedDeliveryArea()
        Sql("INSERT INTO AvisosAreaEstendida VALUES ('PT', '9000', '9999', NULL, 'Ilhas: +1 dia'), ('PT', NULL, NULL, 'Sagres', 'Zona remota'), ('ES', '35000', '35999', NULL, 'Canárias')")
        Assert.Equal({"Ilhas: +1 dia"}, bllUtilizadores.getCarregarAvisoExtendAreaUtilizador("9500", "PT", "Funchal"))
        Assert.Equal({"Zona remota"}, bllUtilizadores.getCarregarAvisoExtendAreaUtilizador("8650", "PT", "SAGRES"))
        Assert.Empty(bllUtilizadores.getCarregarAvisoExtendAreaUtilizador("1000", "PT", "Lisboa"))
    End Sub

    <Fact>
    Public Sub U20_ListCarrierAccountsWithACache()
        Sql("INSERT INTO ContasEnvialia (Conta, Agencia) VALUES ('E1', '001'), ('E2', '002')")
        Sql("INSERT INTO ContasTalnoNix (Conta, AccountCode) VALUES ('T1', 'AC1'), ('T2', 'AC2')")
        Sql("INSERT INTO ContasCTTExpresso VALUES ('U20CTT', '6f1c1ae2-0b43-4f57-9a4e-6d2f1f0c0001', 'CLI1', 'CON1', 7)")
        Sql("INSERT INTO CentrosCTTExpresso VALUES ('U20CE', 'Centro Lisboa', 'Rua do Centro 1, Lisboa')")
        Assert.Equal({"E1", "E2"}, bllEnvialia.Lista().Select(Function(c) c.Conta))
        Assert.Equal({"T1", "T2"}, TalnoNix.Lista().Select(Function(c) c.Conta))
        Sql("INSERT INTO ContasEnvialia (Conta) VALUES ('E3')")
        Sql("INSERT INTO ContasTalnoNix (Conta) VALUES ('T3')")
        Assert.Equal(2, bllEnvialia.ListaCach().Count)
        Assert.Equal(2, TalnoNix.ListaCach().Count)
        Assert.Equal("AC2", TalnoNix.Ficha("T2").AccountCode)
        Assert.Null(TalnoNix.Ficha("T9"))
        Assert.Equal(3, bllEnvialia.Lista().Count)
        Assert.Equal(3, bllEnvialia.ListaCach().Count)
        Assert.Equal(3, TalnoNix.Lista().Count)

        Dim conta = CTTExpresso.FichaCach("U20CTT")
        Assert.Equal(("CLI1", "CON1", CType(7, Integer?)), (conta.ClientId, conta.ContractId, conta.UserID))
        Assert.Null(CTTExpresso.FichaCach("U20CTT9"))
        Assert.Equal("Rua do Centro 1, Lisboa", CTTExpresso.FichaCentroCach("u20ce").Morada)
    End Sub

    <Fact>
    Public Sub U21_MaintainTheServiceCatalogue()
        Servico("S1")
        Servico("S2", False)
        bllServicos.Inserir(New clsServicos With {.Servico = "S3", .Descricao = "Aéreo", .Empresa = "DHL", .Ativo = True, .Etiqueta = True, .Taxas = True})
        Sql("INSERT INTO ModosFaturacao VALUES ('P', 'Peso'), ('V', 'Volume')")
        Sql("INSERT INTO CustosAdicionais VALUES ('COD', 'Cobrança', 2, 0), ('DAC', 'Retorno', 1, 0)")
        Dim s1 = bllServicos.Ficha("S1")
        s1.Descricao = "Zeta" : s1.PerimetroFormulaCalculo = PerimetroFormulasCalculo.HDLW
        bllServicos.Alterar(s1)
        Assert.Equal(PerimetroFormulasCalculo.BicosAmplitudeComprimentos, bllServicos.Ficha("S1").PerimetroFormulaCalculo)
        Assert.Equal({"S1", "S2", "S3"}, bllServicos.Lista().Select(Function(s) s.Servico))
        Assert.Equal({"S1", "S2"}, bllServicos.Lista("UPS").Select(Function(s) s.Servico))
        Assert.Equal({"S3", "S2", "S1"}, bllServicos.Lista_2().Select(Function(s) s.Servico))
        Assert.Equal({"S1", "S3"}, bllServicos.ListaAtivos().Select(Function(s) s.Servico))
        Assert.Equal("Zeta", bllServicos.Pesquisa_Nome("S1").Descricao)
        Assert.Equal({"S3"}, bllServicos.getServicosTaxas().Select(Function(s) s.Codigo))
        Assert.Equal({"S3"}, bllServicos.getServicosEtiqueta().Select(Function(s) s.Servico))
        Assert.Equal({"P", "V"}, bllServicos.getModosFaturacao().Select(Function(m) m.ModoFaturacao))
        Assert.Equal({"COD", "DAC"}, bllServicos.getCustosAdicionais().Select(Function(c) c.CustoAdicional))
        Dim pagina = bllServicos.Lista(2, 2, "Servico; DROP TABLE Servicos", True, "Empresa", "UPS", "eq")
        Assert.Equal((2, 1, "S2"), (pagina.TotalRegistos, pagina.TotalPaginas, CStr(bllServicos.Lista(2, 1, "Servico", True, "Empresa", "UPS", "eq").Linhas.Rows(0)("Servico"))))
        bllServicos.Eliminar("S2")
        Assert.Null(bllServicos.Ficha("S2"))
        Assert.Equal(2, bllServicos.Lista().Count)
    End Sub

    <Fact>
    Public Sub U22_FindTheServicesOpenToAClientOrRoute()
        Servico("S1") : Servico("S2") : Servico("S3", False)
        For Each s In {"S1", "S2", "S3"}
            TabelaCliente("C1", s)
        Next
        PrecoGeral("S1", 5, 9)
        bllServicos.GravarServicoTipoVolumeExtra(New ServicoTipoVolumeExtra With {.Cliente = "C1", .Servico = "S1", .Pacote = "PAL", .Valor = 20})
        bllServicos.GravarServicoZona(New ServicoZona With {.Servico = "S1", .Zona = "Z1", .Tipo = "N", .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}}})
        bllServicos.GravarServicoZona(New ServicoZona With {.Servico = "S2", .Zona = "Z2", .Tipo = "N", .Paises = New List(Of ServicoZonaPais) From {
            New ServicoZonaPais With {.Pais = "PT", .CodigoPostalInicial = "1000", .CodigoPostalFinal = "1999"}}})
        bllZona_Clientes.Inserir(New clsZona_Clientes With {.Servico = "S1", .Cliente = "C1", .Zona = "Z1"})
        bllZona_Clientes.Inserir(New clsZona_Clientes With {.Servico = "S1", .Cliente = "C2", .Zona = "Z2"})

        Assert.Equal({"S1", "S2"}, bllServicos.ListaServicosAtivosCliente("C1").Select(Function(s) s.Servico))
        Assert.Equal("PAL", bllServicos.ListaAtivosETiposDeVolumesCliente("C1")(0).TiposVolumes.Single().Pacote)
        Assert.Equal({"S1", "S2", "S3"}, bllServicos.getServicosCliente("C1").Select(Function(s) s.Servico))
        Assert.Equal(2, bllServicos.Servico_Pais("PT", "C1").Rows.Count)
        Assert.Equal({"S1", "S2"}, bllServicos.ServicosPaisCodigoPostal("PT", "PT", "C1", "1100", "1500", Nothing).Select(Function(s) s.Servico))
        Assert.Equal({"S1"}, bllServicos.ServicosPaisCodigoPostal("PT", "PT", "C1", "1100", "4000", Nothing).Select(Function(s) s.Servico))
        Assert.Equal({"S1", "S3"}, bllServicos.ServicosPaisCodigoPostal("PT", "PT", "C1", "1100", "4000", "S3").Select(Function(s) s.Servico))
        Assert.Equal({"UPS"}, bllServicos.ListaEmpresasPrecos("S1", "C1"))
        Assert.Empty(bllServicos.ListaEmpresasPrecos("S2", "C1"))
        Assert.Equal({"C1", "C2"}, bllServicos.getServicoClientesZonas("S1").Select(Function(z) z.Cliente))
    End Sub

    <Fact>
    Public Sub U23_ConfigureAService()
        Servico("S1")
        Dim pesos As New ServicoPacotesPesos With {.Servico = "S1", .Pacote = "CX", .Pesos = New List(Of Decimal) From {0, 2.5D, -1, 5}}
        bllServicos.GravarServicoPacotePesos(pesos)
        Assert.Equal({2.5D, 5D}, pesos.Pesos)
        bllServicos.GravarServicoPacotePesos(New ServicoPacotesPesos With {.Servico = "S1", .Pacote = "ENV", .Pesos = New List(Of Decimal) From {1}})
        Assert.Equal(3L, Sql("SELECT COUNT(*) FROM Servicos_Pacotes_Pesos"))
        bllServicos.deleteServicoPacote(pesos.ServicoPacote)
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM Servicos_Pacotes_Pesos"))

        Dim zona As New ServicoZona With {.Servico = "S1", .Zona = "Z1", .Tipo = "N", .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}, New ServicoZonaPais}}
        bllServicos.GravarServicoZona(zona)
        Assert.Single(zona.Paises)
        TabelaCliente("C1", "S1")
        Assert.Single(bllServicos.Servico_Pais("PT", "C1").Rows)
        bllServicos.deleteServicoZona(zona.ServicoZona)
        Assert.Empty(bllServicos.Servico_Pais("PT", "C1").Rows)

        Dim extra As New ServicoTipoVolumeExtra With {.Cliente = "", .Servico = "S1", .Pacote = "PAL", .Valor = 10}
        bllServicos.GravarServicoTipoVolumeExtra(extra)
        extra.Valor = 12
        bllServicos.GravarServicoTipoVolumeExtra(extra)
        Assert.Equal(12D, bllServicos.ListaAtivosETiposDeVolumes().Single().TiposVolumes.Single().Valor)
        bllServicos.EliminarServicoTipoVolumeExtra(extra)
        Assert.Empty(bllServicos.ListaAtivosETiposDeVolumes().Single().TiposVolumes)
    End Sub

    <Fact>
    Public Sub ServiceConfiguration_RejectsIncompleteRecords()
        Dim erroPesos = Function(p As ServicoPacotesPesos) Assert.Throws(Of Exception)(Sub() bllServicos.GravarServicoPacotePesos(p)).Message
        Assert.Equal("Tem de especificar o tipo de pacote!", erroPesos(New ServicoPacotesPesos With {.Servico = "S1"}))
        Assert.Equal("Tem de especificar os pesos!", erroPesos(New ServicoPacotesPesos With {.Pacote = "CX"}))
        Assert.Equal("Tem de especificar os pesos!", erroPesos(New ServicoPacotesPesos With {.Pacote = "CX", .Pesos = New List(Of Decimal) From {0, -2}}))
        Dim erroZona = Function(z As ServicoZona) Assert.Throws(Of Exception)(Sub() bllServicos.GravarServicoZona(z)).Message
        Assert.Equal("Tem de especificar a zona!", erroZona(New ServicoZona With {.Tipo = "N"}))
        Assert.Equal("Tem de especificar o tipo de zona!", erroZona(New ServicoZona With {.Zona = "Z1"}))
        Assert.Equal("Tem de especificar os paises!", erroZona(New ServicoZona With {.Zona = "Z1", .Tipo = "N"}))
        Assert.Equal("Tem de especificar os paises!", erroZona(New ServicoZona With {.Zona = "Z1", .Tipo = "N", .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = ""}}}))
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM Servicos_Pacotes") + Sql("SELECT COUNT(*) FROM Servicos_Zonas"))
    End Sub

    <Fact>
    Public Sub U24_LookUpVolumetricFactorsAndWriteBackWeights()
        Servico("S1") : Servico("S2")
        bllServicos.Inserir(New clsServicos With {.Servico = "D1", .Empresa = "DHL", .Ativo = True})
        Sql("INSERT INTO Volumetria VALUES ('S1', 'C1', 0.0003), ('S1', '', 0.00025), ('S2', 'C2', 0.0004), ('D1', '', 0.0005)")
        Sql("INSERT INTO Cartas_Porte (ID, Serie, Carta_Porte, CartaPorte, Num_Carta_Porte_Ext, Cliente, Servico) VALUES ('a', 'A', 1, 'A1', 'X1', 'C1', 'S1'), ('b', 'A', 2, 'A2', 'X2', 'C3', 'S1'), ('c', 'A', 3, 'A3', NULL, 'C3', 'S2')")
        Sql("INSERT INTO CP_Pacotes (Serie, Carta_Porte, Id_Pacote, Peso) VALUES ('A', 1, 1, 1), ('A', 1, 2, 1)")
        Assert.Equal(0.0003D, bllServicos.VolumetriaServicos("C1", "S1").Single().Valor)
        Assert.Equal(0.0003D, CDec(bllServicos.VolumetriaPersonalizadaCliente("C1", "S1")))
        Assert.Equal(0D, CDec(bllServicos.VolumetriaPersonalizadaCliente("C3", "S1")))
        Assert.Equal({0.00025D, 0.0003D, 0.0004D}, bllUtilizadores.Lista_Volumetria("UPS").Select(Function(v) v.Valor))
        Assert.Equal(0.0003D, CDec(bllServicos.VolumetriaServicoCliente("X1", Nothing)))
        Assert.Equal(0.00025D, CDec(bllServicos.VolumetriaServicoCliente(Nothing, "A2")))
        Assert.Equal(0.0002D, CDec(bllServicos.VolumetriaServicoCliente(Nothing, "A3")))
        Assert.Equal(0.0003D, CDec(bllServicos.VolumetriaPersonalizadaClienteCP("X1", Nothing)))
        Assert.Equal(0D, CDec(bllServicos.VolumetriaPersonalizadaClienteCP("X2", Nothing)))

        bllServicos.UpdateValorVolumetria(0.0003D, "A1", 4.5D)
        bllServicos.UpdateValorPesoCPPacotes("A", "1", 2.25D)
        Assert.Equal(4.5D, CDec(Sql("SELECT PesoTaxavel FROM Cartas_Porte WHERE CartaPorte = 'A1'")))
        Assert.Equal(4.5D, CDec(Sql("SELECT SUM(Peso) FROM CP_Pacotes WHERE Serie = 'A' AND Carta_Porte = 1")))
    End Sub

    <Fact>
    Public Sub U25_ChooseTheUPSAccountForAShipment()
        Sql("INSERT INTO UPS_Contas_Volumetria VALUES ('S1', '1A559W', 0.0002), ('S1', 'Y6W565', 0.00025)")
        Sql("INSERT INTO UPS_Contas_Conversao VALUES ('PT', 'ES', NULL, 0, 20, 'Y6W565'), ('PT', NULL, 'S1', 20, NULL, 'CONTA3')")
        Sql("INSERT INTO UPS_CodigosPostaisIC VALUES ('ES', '35000', '35999'), ('ES', '38000', '38999')")
        Assert.Equal(0.00025D, CDec(bllServicos.VolumetriaContasUPS("S1", "Y6W565")))
        Dim conta = Function(destino As String, peso As Decimal) CStr(bllServicos.UPSContaConversao("PT", destino, "S1", "1000", "28001", "CX", "UPS", peso, peso + 1, peso, "1A559W"))
        Assert.Equal("Y6W565", conta("ES", 5))
        Assert.Equal("CONTA3", conta("FR", 25))
        Assert.Equal("1A559W", conta("FR", 5))
        Assert.NotNull(bllServicos.CodigoPostalIC("38100", "ES"))
        Assert.Null(bllServicos.CodigoPostalIC("28001", "ES"))
    End Sub

    <Fact>
    Public Sub U26_LookUpFuelSurcharges()
        Servico("S1") : Servico("S2")
        Dim c1 = Cliente("C1")
        c1.Desconto_Taxa_Combustivel = 50
        bllUtilizadores.Alterar(c1, "op")
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "S2", .TaxaCombustivel = 3}, "op")
        For Each t In {(-30, 6D), (-1, 8D), (10, 20D)}
            TaxasCombustivel.Inserir(Date.Today.AddDays(t.Item1), New List(Of TaxaCombustivel) From {
                New TaxaCombustivel With {.Servico = "S1", .Taxa = t.Item2}, New TaxaCombustivel With {.Servico = "S2", .Taxa = t.Item2 + 2}}, "op", 1.5D)
        Next
        Assert.Equal({8D, 10D}, bllServicos.TaxaCombustivelServicosGeral("").Select(Function(t) t.Valor))
        Assert.Equal({"S2"}, bllServicos.TaxaCombustivelServicosGeral("S2").Select(Function(t) t.Servico))
        Assert.Equal({4D, 3D}, bllServicos.TaxaCombustivelServicosCliente("C1", Nothing).Select(Function(t) t.Valor))
        Assert.Equal({8D}, bllServicos.TaxaCombustivelServicosCliente("C2", "S1").Select(Function(t) t.Valor))
    End Sub

    <Fact>
    Public Sub U27_MaintainCompanies()
        bllEmpresas.Inserir(New clsEmpresas With {.Empresa = "UPS", .Nome = "United", .Seguimento = True})
        bllEmpresas.Inserir(New clsEmpresas With {.Empresa = "DHL", .Nome = "Dhl"})
        bllEmpresas.Inserir(New clsEmpresas With {.Empresa = "OLD", .Nome = "Antiga", .Ativo = False})
        Servico("S1")
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "11", .Descricao = "Standard", .Seguimento = True})
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "65", .Descricao = "Saver"})
        Dim dhl = bllEmpresas.Ficha("DHL")
        dhl.Nome = "DHL Express"
        bllEmpresas.Alterar(dhl)
        Assert.Equal({"DHL", "OLD", "UPS"}, bllEmpresas.Lista().Select(Function(e) e.Empresa))
        Assert.Equal({"DHL Express", "United"}, bllEmpresas.ListaAtivas().Select(Function(e) e.Nome))
        Assert.Equal({"", "DHL", "UPS"}, bllEmpresas.ListaAtivasTodas().Select(Function(e) e.Empresa))
        Assert.Equal({"UPS"}, bllEmpresas.ListaEmpresasAtivas().Select(Function(e) e.Empresa))
        Assert.Equal({"11"}, bllEmpresas.getEmpresaServicosSeguimento("UPS").Select(Function(s) s.Codigo))
        bllEmpresas.Eliminar("OLD")
        Assert.Null(bllEmpresas.Ficha("OLD"))
    End Sub

    <Fact>
    Public Sub U28_MaintainACompanysServices()
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "11", .Descricao = "Standard"})
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "65", .Descricao = "Saver"})
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "DHL", .Servico = "11", .Descricao = "Outro"})
        Dim s = bllEmpresa_Servicos.Ficha("UPS", "65")
        s.Descricao = "Express Saver"
        bllEmpresa_Servicos.Alterar(s)
        Assert.Equal({"Standard", "Express Saver"}, bllEmpresa_Servicos.Lista("UPS").Select(Function(x) x.Descricao))
        bllEmpresa_Servicos.Eliminar("UPS", "11")
        Assert.Null(bllEmpresa_Servicos.Ficha("UPS", "11"))
        Assert.Equal("Outro", bllEmpresa_Servicos.Ficha("DHL", "11").Descricao)
    End Sub

End Class
