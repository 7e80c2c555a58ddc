''' <summary>
''' xUnit tests that drive the user, entity, service, price-table and company business classes
''' through their public calls and check the results, messages and stored rows. Each test builds its
''' own data with the private helpers at the top (Cliente, Servico, TabelaCliente, PrecoGeral, Dia),
''' adding raw rows through the inherited Sql helper where no business call exists. Failures are
''' read back as message text through Erro, so the exact wording of each validation message is part
''' of what is checked. Tests that set the shared bllUtilizadores.UtilizadorAtual clear it again in
''' a Finally block, so later tests do not run as a logged-in user.
''' </summary>
Public Class UtilizadoresTests
    Inherits BaseDados

    ''' <summary>
    ''' Expected when Particular is left unset; it is shared by the client-record and entity
    ''' validation tests, where it appears alone or joined with other messages.
    ''' </summary>
    Private Const SemParticular As String = "Tem de especificar se o cliente é empresarial ou particular."

    Private Shared Sub Cliente(codigo As String, Optional mais As Action(Of clsUtilizadores) = Nothing, Optional nome As String = Nothing, Optional cargo As String = "Cliente")
        Dim u As New clsUtilizadores With {.Username = codigo, .Password = "pw", .Nome = If(nome, codigo), .Cargo = cargo, .Filial = "LIS", .Particular = False, .Email = codigo & "@x.pt"}
        If mais IsNot Nothing Then mais(u)
        bllUtilizadores.Inserir(u)
    End Sub

    ''' <summary>
    ''' xUnit's Assert.Throws(Of Exception) matches the exact type, so it fails if the call throws a
    ''' subclass of Exception or throws nothing. A match returns only the message, for comparison
    ''' with the expected Portuguese text.
    ''' </summary>
    Private Shared Function Erro(acao As Action) As String
        Return Assert.Throws(Of Exception)(acao).Message
    End Function

    ''' <summary>
    ''' Each service gets a Conversao of 0.0002; U24 reads this value back as the last fallback
    ''' volumetric factor, for a waybill whose client and service have no Volumetria row.
    ''' </summary>
    Private Shared Sub Servico(codigo As String, Optional ativo As Boolean = True)
        bllServicos.Inserir(New clsServicos With {.Servico = codigo, .Descricao = codigo, .Empresa = "UPS", .Ativo = ativo, .Conversao = 0.0002D})
    End Sub

    ''' <summary>The client's table for the service: weight steps (zone Z1, package CX) given as weight, price, weight, price…</summary>
    Private Shared Sub TabelaCliente(codigo As String, servico As String, ParamArray precos As Decimal())
        ' Pairs are read by index: with precos 5, 8, 10, 12 this builds steps (5 kg, 8) and (10
        ' kg, 12). Integer division drops an odd trailing value. With no prices the list is empty,
        ' which still records that the client has a table for the service, as U15 needs for S2.
        Dim pesos = Enumerable.Range(0, precos.Length \ 2).Select(Function(i) New ServicoPrecoPeso With {.Zona = "Z1", .Pacote = "CX", .Peso = precos(2 * i), .Preco = precos(2 * i + 1)})
        ' The step list is materialised with ToList before it is saved, so the lazy Select runs
        ' once.
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = codigo, .Servico = servico, .Pesos = pesos.ToList()}, "op")
    End Sub

    Private Shared Sub PrecoGeral(servico As String, peso As Decimal, preco As Decimal)
        ' Writes a price row that no single client owns, and is filled only for zone Z1 and
        ' package CX. U15 checks that a quote priced this way is marked "*" in TabelaGeral, and
        ' U14 prints it next to client steps.
        bllZonas_Precos.Inserir(New clsZonas_Precos With {.Servico = servico, .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Peso = peso, .Preco = preco})
    End Sub

    ''' <summary>The (base64) body of an e-mail written to the pickup folder.</summary>
    Private Shared Function Corpo(eml As String) As String
        ' The body is taken from the first blank line (the end of the headers) onward, its line
        ' breaks are removed, and the remaining base64 is decoded as UTF-8. If the message has no
        ' blank line, IndexOf gives -1 and Substring throws.
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(eml.Substring(eml.IndexOf(vbCrLf & vbCrLf)).Replace(vbCrLf, "")))
    End Function

    ''' <summary>A Tuesday pickup window: start and end hours of today, then those of the optional second window.</summary>
    Private Shared Function Dia(ParamArray horas As Integer()) As List(Of DiaRecolha)
        ' A missing index gives Nothing instead of a date, so Dia(9, 12) builds only the first
        ' window and leaves both second-window dates empty. Hours are added to today's date, so
        ' every time falls on the current day.
        Dim h = Function(i As Integer) If(i < horas.Length, Date.Today.AddHours(horas(i)), CType(Nothing, Date?))
        ' Each call returns a one-item list; tests that need two Tuesday entries concatenate two
        ' Dia results (see the validation test).
        Return {New DiaRecolha With {.Dia = eDiasRecolha.Terca, .DataInicial = h(0), .DataFinal = h(1), .DataInicial2 = h(2), .DataFinal2 = h(3)}}.ToList()
    End Function

    <Fact>
    Public Sub U1_LogIn()
        ' C2 gets EnvioMassivo, which the last assertion needs; C1 is the plain client.
        Cliente("C1")
        Cliente("C2", Sub(u) u.EnvioMassivo = True)
        Assert.Equal("C1", bllUtilizadores.Login("C1", "pw").Username)
        ' A wrong password gives Nothing, not an exception.
        Assert.Null(bllUtilizadores.Login("C1", "errada"))
        Assert.Null(bllUtilizadores.LoginExterno("C1", "pw").UPS_Conta)
        ' LoginExternoMassivo refuses C1 (no EnvioMassivo) with Nothing, while LoginExterno
        ' accepts the same credentials.
        Assert.Null(bllUtilizadores.LoginExternoMassivo("C1", "pw"))
        Assert.Null(bllUtilizadores.LoginExternoMassivo("C2", "pw").UPS_Conta)
    End Sub

    <Fact>
    Public Sub U2_HoldTheSessionUserAndCheckPermissions()
        ' The permission table has no business insert call, so its two rows go in with raw SQL;
        ' getPermissoesSistema later returns them in this order.
        Sql("INSERT INTO PermissoesSistema VALUES (1, 'Faturar'), (2, 'Administrar')")
        Cliente("C1", Sub(u) u.Permissoes = {New PermissaoSistema With {.Permissao = 1}}.ToList())
        Cliente("C2", Sub(u) u.AcessoNegadoCE = True)
        Try
            ' The session user is shared state, so TemPermisssao answers for whoever is set here.
            bllUtilizadores.UtilizadorAtual = bllUtilizadores.Login("C1", "pw")
            ' C1 was given only permission 1, so asking about 2 must be false.
            Assert.Equal((True, False), (bllUtilizadores.TemPermisssao(1), bllUtilizadores.TemPermisssao(2)))
        Finally
            ' Cleared even if the assertion fails, so other tests do not inherit a logged-in user.
            bllUtilizadores.UtilizadorAtual = Nothing
        End Try
        ' With no session user, even a permission C1 holds reads false.
        Assert.False(bllUtilizadores.TemPermisssao(1))
        Assert.Equal({"Faturar", "Administrar"}, bllUtilizadores.getPermissoesSistema().Select(Function(p) p.Descricao))
        ' Only C2 has AcessoNegadoCE set, so the result is True for C2 and False for C1.
        Assert.Equal((True, False), (bllUtilizadores.verSeAcessoNegadoCE("C2"), bllUtilizadores.verSeAcessoNegadoCE("C1")))
    End Sub

    <Fact>
    Public Sub U3_ChangeOrResetAPassword()
        Cliente("C1")
        ' The second change fails because the first call already replaced "pw" with "nova", so the
        ' old password no longer matches.
        Assert.Equal((True, False), (bllUtilizadores.Alterar_Password("C1", "pw", "nova"), bllUtilizadores.Alterar_Password("C1", "pw", "outra")))
        ' Reset needs no old password but returns False for a code that has no user.
        Assert.Equal((True, False), (bllUtilizadores.Reset_Password("C1", "reposta"), bllUtilizadores.Reset_Password("X9", "reposta")))
        Assert.NotNull(bllUtilizadores.Login("C1", "reposta"))
        Assert.Equal("Tem de especificar a password antiga!", Erro(Sub() bllUtilizadores.Alterar_Password("C1", "", "x")))
        ' Missing values are checked before the user's old password is compared, so each empty or
        ' Nothing argument gives its own message.
        Assert.Equal("Tem de especificar a nova password!", Erro(Sub() bllUtilizadores.Alterar_Password("C1", "x", Nothing)))
        Assert.Equal("Tem de especificar o código de utilizador!", Erro(Sub() bllUtilizadores.Alterar_Password("", "x", "y")))
        ' The expected hash is SHA-1 over the UTF-16LE bytes (Encoding.Unicode) of the text,
        ' written by BitConverter.ToString as upper-case hex pairs joined by hyphens.
        Assert.Equal(BitConverter.ToString(Security.Cryptography.SHA1.HashData(Text.Encoding.Unicode.GetBytes("abc"))), bllUtilizadores.PasswordHash("abc"))
    End Sub

    <Fact>
    Public Sub U4_MaintainAClientOrStaffRecord()
        ' Inserted directly, not through Cliente, so fields such as the UPS account and payment
        ' codes are left for Inserir to fill.
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C1", .Particular = True, .DiasRecolha = Dia(9, 12, 14, 18), .ContasTerceiros = {New clsContaTerceiros With {.Conta = "T1"}}.ToList(),
            .SeguroNacionalData = Date.Today, .SeguroInternacionalData = Date.Today, .Desconto_Seguro_Internacional = 3})
        Dim f = bllUtilizadores.FichaCompleta("C1")
        ' Account and payment codes that were never set come back filled with these values.
        Assert.Equal(("1A559W", "1A559W", 1S, 2S), (f.UPS_Conta, f.ContaTerceiros, f.PagamentoPortes, f.PagamentoDespesasAlfandegarias))
        ' The second pickup window and third-party account come back intact. The national
        ' insurance date is expected back as Nothing although it was set, while the international
        ' one keeps today.
        Assert.Equal((Date.Today.AddHours(14), "T1", Nothing, CType(Date.Today, Date?)), (f.DiasRecolha.Single().DataInicial2.Value, f.ContasTerceiros.Single().Conta, f.SeguroNacionalData, f.SeguroInternacionalData))
        ' Alterar, GravarNotas and AlterarUtilizadorHoraLimiteRecolha each write their own field;
        ' Ficha below reads all three back.
        f.Nome = "Alfa" : bllUtilizadores.Alterar(f, "op")
        bllUtilizadores.GravarNotas("C1", "Notas", "op")
        bllUtilizadores.AlterarUtilizadorHoraLimiteRecolha("C1", Date.Today.AddHours(17), "op")
        f = bllUtilizadores.Ficha("C1")
        Assert.Equal(("Alfa", "Notas", Date.Today.AddHours(17)), (f.Nome, f.Notas, f.HoraLimiteRecolha.Value))
        Assert.Single(bllUtilizadores.Lista())
        bllUtilizadores.Eliminar("C1")
        ' After Eliminar, FichaCompleta gives Nothing instead of throwing.
        Assert.Null(bllUtilizadores.FichaCompleta("C1"))
    End Sub

    <Fact>
    Public Sub Alterar_KeepsThirdPartyAccountsThatFichaDoesNotRead()
        Cliente("C1", Sub(u) u.ContasTerceiros = {New clsContaTerceiros With {.Conta = "T1"}}.ToList())
        ' Ficha returns a record without third-party accounts; saving it back through Alterar must
        ' not delete the account stored by Inserir.
        bllUtilizadores.Alterar(bllUtilizadores.Ficha("C1"), "op")
        Dim f = bllUtilizadores.FichaCompleta("C1")
        Assert.Equal("T1", f.ContasTerceiros.Single().Conta)
        ' An explicitly empty list, on a record read by FichaCompleta, does remove the accounts.
        f.ContasTerceiros.Clear() : bllUtilizadores.Alterar(f, "op")
        Assert.Empty(bllUtilizadores.FichaCompleta("C1").ContasTerceiros)
    End Sub

    <Fact>
    Public Sub Validar_RejectsInvalidClientRecords()
        ' Each case changes one field on an otherwise valid client and returns the message that
        ' Inserir throws.
        Dim falha = Function(mais As Action(Of clsUtilizadores)) Erro(Sub() Cliente("C1", mais))
        Assert.Equal(SemParticular, falha(Sub(u) u.Particular = Nothing))
        Assert.Equal("Tem de especificar o motivo da suspensão.", falha(Sub(u) u.ContaSuspensa = True))
        ' The e-mail list and the model for PackingList validation must be given together; each
        ' one alone gives the message for the other.
        Assert.Equal("Tem de especificar o modelo para o envio de mail de validação de PackingList.", falha(Sub(u) u.EmailsValidacaoPackingList = "a@b.pt"))
        Assert.Equal("Tem de especificar os email para o envio da validação de PackingList.", falha(Sub(u) u.LogisticaModeloEmailValidacaoPackingList = "M1"))
        ' Rejected windows: start 12 after end 9; a second window with no end; a second window
        ' that ends (14) before it starts (18); a second window starting at 10, inside the first;
        ' and a second window starting at 8, before the first.
        For Each d In {Dia(12, 9), Dia(9, 12, 14), Dia(9, 12, 18, 14), Dia(9, 12, 10, 18), Dia(9, 12, 8, 18)}
            Assert.StartsWith("Terca: Horário", falha(Sub(u) u.DiasRecolha = d))
        Next
        ' Alterar runs the same check as Inserir: a blank record fails first on Particular.
        Assert.Equal(SemParticular, Erro(Sub() bllUtilizadores.Alterar(New clsUtilizadores, "op")))
        ' Accepted: windows whose start equals their end (9 to 9, 12 to 12), a second window that
        ' starts exactly where the first ends (12), and two entries for the same Tuesday.
        Cliente("C1", Sub(u) u.DiasRecolha = Dia(9, 9, 12, 12).Concat(Dia(9, 12, 12, 18)).ToList())
        Assert.Equal(2, bllUtilizadores.FichaCompleta("C1").DiasRecolha.Count)
    End Sub

    <Fact>
    Public Sub U5_LetAClientConfirmTheirOwnDetails()
        Cliente("C1")
        Dim f As New clsUtilizadores With {.Username = "C1", .Nome = "A", .Contacto = "A", .Telefone = "2", .Morada = "R", .Pais = "PT", .Codigo_Postal = "1000", .Localidade = "L"}
        ' The client confirms every field; with only the e-mail missing, confirmation is refused
        ' with the e-mail message.
        Assert.Equal("Tem de preencher o email.", Erro(Sub() bllUtilizadores.ValidarFicha(f)))
        f.Email = "a@x.pt" : bllUtilizadores.ValidarFicha(f)
        ' A successful ValidarFicha stamps FichaValidada on the stored client.
        Assert.NotNull(bllUtilizadores.Ficha("C1").FichaValidada)
    End Sub

    <Fact>
    Public Sub U6_DuplicateAClientAccount()
        Cliente("C1", nome:="Alfa")
        For Each codigo In {"A", "B"}
            bllEnderecos.Inserir(New clsEnderecos With {.Cliente = "C1", .Codigo = codigo, .Nome = "D", .Morada1 = "R", .CodigoPostal = "1000", .Cidade = "L", .Pais = "PT", .Telefone = "2"})
        Next
        ' True copies the address book (both addresses A and B) with the account; False below
        ' copies the account only.
        bllUtilizadores.DuplicarConta("C1", "C1B", True)
        Assert.Equal("Alfa", bllUtilizadores.Ficha("C1B").Nome)
        Assert.Equal(2, bllEnderecos.Lista("C1B").Count)
        bllUtilizadores.DuplicarConta("C1", "C1C", False)
        Assert.Empty(bllEnderecos.Lista("C1C"))
        ' CopiarAgenda adds the address book to an account that was duplicated without it.
        bllUtilizadores.CopiarAgenda("C1", "C1C")
        Assert.Equal(2, bllEnderecos.Lista("C1C").Count)
    End Sub

    <Fact>
    Public Sub U7_FindAndListClientsStaffAndCouriers()
        ' Positional arguments: the callback, then the name. C1 is the only client with
        ' consolidated invoicing.
        Cliente("C1", Sub(u) u.FaturacaoConsolidada = True, "Alfa")
        Cliente("C2", nome:="Beta")
        ' E1 and E2 are created as staff with cargo "Estafeta"; E2 is inactive and must be left
        ' out of every courier list below.
        Cliente("E1", Nothing, "Rui", "Estafeta")
        Cliente("E2", Sub(u) u.Ativo = False, "Zé", "Estafeta")
        ' PesquisaClientesNome matches the start of the name without regard to case ("alf" finds
        ' Alfa).
        Assert.Equal({"Alfa", "Beta", "C1", "C1"}, {bllUtilizadores.Pesquisa_Nome("C1").Descricao, bllUtilizadores.Pesquisa_Nome_Conta_Faturacao("C2").Descricao,
                     bllUtilizadores.PesquisaClientesNome("alf").Single().Codigo, bllUtilizadores.getFaturacaoConsolidadeUsers().Single()})
        Assert.Equal({"C1", "C2"}, bllUtilizadores.listaClientesSimples().Select(Function(s) s.Codigo))
        ' Only the two clients are listed for branch LIS, though the couriers share that branch.
        Assert.Equal({"C1", "C2"}, bllUtilizadores.ListaClientesFilia("LIS"))
        Assert.Equal({"E1", "E1", "E1"}, {bllUtilizadores.ListaSimplesCargo("Estafeta", "LIS").Single().Codigo, bllUtilizadores.ListaSimplesCargo2("Estafeta", "LIS").Single().Username,
                     bllUtilizadores.ListaEstafetasAtivos().Single().Username})
        Assert.Equal({"Todos", "Rui"}, bllUtilizadores.ListaSimplesCargo_Todos("Estafeta", "LIS").Select(Function(s) s.Nome))
        ' This list is expected to start with a blank username entry ahead of the active courier.
        Assert.Equal({"", "E1"}, bllUtilizadores.ListaEstafetasAtivosTodas().Select(Function(s) s.Username))
    End Sub

    <Fact>
    Public Sub U8_RecordWebSignUpRequests()
        bllRegisto_Clientes.Inserir(New clsRegisto_Clientes With {.ID = "R1"})
        bllRegisto_Clientes.Inserir(New clsRegisto_Clientes With {.ID = "R2"})
        ' The record is read back, changed and saved with Alterar; Eliminar then removes R1, so
        ' only R2 with "Porto" remains.
        Dim r = bllRegisto_Clientes.Ficha("R2") : r.Localidade = "Porto"
        bllRegisto_Clientes.Alterar(r)
        bllRegisto_Clientes.Eliminar("R1")
        Assert.Equal({"Porto"}, bllRegisto_Clientes.Lista().Select(Function(x) x.Localidade))
        Assert.True(bllRegisto_Clientes.Existe_Registos())

        ' E1 holds the NIF used by the second registration below.
        Entidades.Gravar(New Entidade With {.Codigo = "E1", .NIF = "500000009", .Particular = False, .VIP = True})
        Dim registo = Function(nif As String) New Entidade With {.Nome = "G", .NIF = nif, .Morada = New EntidadeMorada With {.Morada = New clsMorada With {
            .Contacto = "A", .Telefone = "2", .Morada1 = "R", .Pais = "PT", .CodigoPostal = "4000", .Cidade = "P", .Email = "g@x.pt"}}}
        ' Both calls add a sign-up row (count goes from 1 to 3); the result is True only for the
        ' NIF already held by entity E1.
        Assert.Equal((False, True), (Entidades.InserirRegisto(registo("500000002")), Entidades.InserirRegisto(registo("500000009"))))
        Assert.Equal(3, bllRegisto_Clientes.Lista().Count)
        ' A registration without an address is refused before it is stored.
        Assert.Equal("Tem de preencher a morada.", Erro(Sub() Entidades.InserirRegisto(New Entidade With {.Nome = "X"})))
    End Sub

    <Fact>
    Public Sub U9_ConvertASignUpOrProspectIntoAClient()
        bllRegisto_Clientes.Inserir(New clsRegisto_Clientes With {.ID = "R1", .Localidade = "Lisboa"})
        bllUtilizadores.RegistarPedidoCliente("R1", "C9", "a@x.pt", "LIS", "Alfa", "op")
        ' The password is read from the table so it can be checked against both the e-mail body
        ' and a login.
        Dim password = CStr(Sql("SELECT Password FROM Utilizadores WHERE Username = 'C9'"))
        Dim email = EmailsEnviados().Single()
        Assert.Contains("To: a@x.pt", email)
        Assert.Contains("Password: " & password, Corpo(email))
        ' The password sent by e-mail logs in, and the locality comes from the sign-up record.
        Assert.Equal("Lisboa", bllUtilizadores.Login("C9", password).Localidade)
        Assert.False(bllRegisto_Clientes.Existe_Registos())
        ' A request code that does not exist is refused with an exception.
        Assert.Throws(Of Exception)(Sub() bllUtilizadores.RegistarPedidoCliente("R9", "C11", "x@x.pt", "LIS", "X", "op"))

        Dim id = Guid.NewGuid()
        bllRegisto_Clientes.Inserir(New clsRegisto_Clientes With {.ID = id.ToString(), .Nome = "Beta", .Localidade = "Porto", .Particular = True})
        ' A sign-up keyed by a Guid becomes entity E1 of type Prospecto in branch POR, with its
        ' locality moved into the address city.
        Entidades.ConverterRegisto(id, "E1", "POR")
        Dim e1 = Entidades.Ficha("E1")
        Assert.Equal((TiposEntidade.Prospecto, "POR", "Porto"), (e1.Tipo, e1.Filial, e1.Morada.Morada.Cidade))
        ' The conversion request is listed until ConverterCliente handles it; afterwards
        ' ExistePedidoConversaoCliente is false again.
        Entidades.PedidoConversaoCliente(e1.ID, "op")
        Assert.True(Entidades.ExistePedidoConversaoCliente())
        Assert.Equal("E1", CStr(Entidades.ListaPedidoConversaoCliente().Rows(0)("Codigo")))
        Entidades.ConverterCliente(e1.ID, "C10", "op")
        Dim c10 = bllUtilizadores.Ficha("C10")
        ' The new client C10 takes name and locality from the entity and is linked back to it by
        ' Entidade, and the entity's type changes to Cliente.
        Assert.Equal(("Beta", "Porto", CType(e1.ID, Guid?), TiposEntidade.Cliente), (c10.Nome, c10.Localidade, c10.Entidade, Entidades.Ficha(e1.ID).Tipo))
        Assert.False(Entidades.ExistePedidoConversaoCliente())
    End Sub

    <Fact>
    Public Sub U10_MaintainAnEntityAndItsContacts()
        ' Entry methods have no business insert call, so one is added with raw SQL for
        ' getMetodosEntrada.
        Sql("INSERT INTO MetodosEntrada VALUES ('WEB', 'Internet')")
        Dim e1 As New Entidade With {.Codigo = "E1", .Particular = False, .Tipo = TiposEntidade.Cliente, .AreaNegocio = "Têxtil", .Situacao = "Ativa",
            .Morada = New EntidadeMorada With {.Tipo = "Sede", .Descricao = "Sede", .Morada = New clsMorada With {.Cidade = "Lisboa", .Telefone = "21"}},
            .ContasExternas = New EntidadeContasExternas With {.UPSUser = "u", .UPSPass = "", .UPSPagamentoDespesasAlfandegarias = 2, .UPSPagamentoDespesasAlfandegariasConta = "X1"}}
        Entidades.Gravar(e1)
        Dim f = Entidades.Ficha(e1.ID)
        ' The UPS password and the customs-payment account are both expected back as Nothing,
        ' although the saved object set them.
        Assert.Equal(("E1", "Lisboa", "u", Nothing, Nothing), (f.Codigo, f.Morada.Morada.Cidade, f.ContasExternas.UPSUser, f.ContasExternas.UPSPass, f.ContasExternas.UPSPagamentoDespesasAlfandegariasConta))
        ' E1 is a Cliente, so the Prospecto list is empty.
        Assert.Empty(Entidades.Lista(TiposEntidade.Prospecto))
        Assert.Equal(("21", "E1"), (Entidades.ListaExtra(TiposEntidade.Cliente).Single().Telefone, Entidades.ListaEntidadesApoioCliente().Single().Codigo))
        Assert.Equal({"Têxtil", "Ativa"}, Entidades.AreasNegocio().Concat(Entidades.getListaSituacoes()))
        Assert.Equal("Internet", Entidades.getMetodosEntrada().Single().Descricao)

        Dim armazem As New EntidadeMorada With {.Entidade = e1.ID, .Tipo = "Armazém", .Descricao = "Armazém", .Morada = New clsMorada With {.Cidade = "Sintra"}}
        Entidades.GravarMorada(armazem)
        ' A lookup by ID alone finds the address; Gravar/GravarMorada fill in the ID on the passed
        ' object.
        Assert.Equal("Sintra", Entidades.getMorada(New EntidadeMorada With {.ID = armazem.ID}).Morada.Cidade)
        Entidades.EliminarMorada(armazem)
        Assert.Null(Entidades.getMorada(armazem))
        ' All failures are gathered into one message, each line ending in vbNewLine, instead of
        ' stopping at the first.
        Assert.Equal("Tem de especificar o tipo do contacto." & vbNewLine & "Tem de especificar uma descrição do contacto." & vbNewLine, Erro(Sub() Entidades.GravarMorada(New EntidadeMorada)))
        Entidades.Eliminar(e1.ID, "op")
        ' After Eliminar the entity leaves Lista but is still returned by ListaAtuaisEAntigos.
        Assert.Empty(Entidades.Lista(Nothing))
        Assert.Single(Entidades.ListaAtuaisEAntigos(Nothing))
    End Sub

    <Fact>
    Public Sub Entidades_Validar_RejectsInvalidEntities()
        Dim falha = Function(e As Entidade) Erro(Sub() Entidades.Gravar(e))
        ' A blank entity reports both the missing code and the missing Particular, in that order.
        Assert.Equal("Tem de especificar o código." & vbNewLine & SemParticular & vbNewLine, falha(New Entidade))
        ' Each address in the semicolon list is checked; the message names only the one that
        ' fails.
        Assert.Equal("O email 'nao-e-email' não é válido.", falha(New Entidade With {.Codigo = "E1", .Particular = True, .EnvioFaturaAutomaticaEmails = "a@x.pt;nao-e-email"}))
        ' Entities use the same pickup-window rule as users: a second window starting at 10,
        ' inside 9 to 12, is refused.
        Assert.Equal("Terca: Horário alternativo inválido", falha(New Entidade With {.Codigo = "E1", .Particular = True, .DiasRecolha = Dia(9, 12, 10, 18)}))
        Dim contas = Function(c As EntidadeContasExternas) falha(New Entidade With {.Codigo = "E1", .Particular = True, .ContasExternas = c})
        ' Choosing a payment method for shipping without an account is refused.
        Assert.Equal("Tem de especificar a conta para o pagamento dos portes.", contas(New EntidadeContasExternas With {.UPSPagamentoPortes = 1}))
        ' The customs payment is checked the same way when a UPS user is given.
        Assert.Equal("Tem de especificar a conta para o pagamento das taxas alfandegárias.", contas(New EntidadeContasExternas With {.UPSUser = "u", .UPSPagamentoDespesasAlfandegarias = 1}))
    End Sub

    <Fact>
    Public Sub U11_AttachFilesToAnEntity()
        ' Both the source file and the attachments folder sit under the inherited PastaEmails
        ' folder.
        Dim origem = IO.Path.Combine(PastaEmails, "contrato.pdf"), pasta = IO.Path.Combine(PastaEmails, "anexos")
        IO.Directory.CreateDirectory(PastaEmails)
        IO.File.WriteAllText(origem, "")
        Dim e1 As New Entidade With {.Codigo = "E1", .Particular = True}
        Entidades.Gravar(e1)
        Dim anexos = {New EntidadeAnexo With {.Entidade = e1.ID, .Caminho = origem}, New EntidadeAnexo With {.Entidade = e1.ID, .Caminho = origem}}
        ' The attachments folder comes from the PastaTabelas parameter and is not created yet, so
        ' the first insert must fail.
        bllConfiguracao.Inserir(New clsParametros With {.PastaTabelas = pasta})
        Assert.Equal("A pasta dos anexos não foi encontrada", Erro(Sub() Entidades.InserirAnexo(anexos(0))))
        ' With the folder still missing, a path that is not a file gives the file message, so the
        ' source file is checked before the folder.
        Assert.Equal("O ficheiro original não foi encontrado", Erro(Sub() Entidades.InserirAnexo(New EntidadeAnexo With {.Entidade = e1.ID, .Caminho = pasta})))
        IO.Directory.CreateDirectory(pasta)
        ' The same source is attached twice; the folder must then hold two files, so each insert
        ' stores its own copy.
        Entidades.InserirAnexo(anexos(0)) : Entidades.InserirAnexo(anexos(1))
        Assert.Equal(2, IO.Directory.GetFiles(pasta).Length)
        ' The stored name is the source file name, not the full path.
        Assert.Equal("contrato.pdf", Entidades.Ficha(e1.ID).Anexos(0).Nome)
        Entidades.EliminarAnexo(anexos(0))
        ' EliminarAnexo removes the file at the attachment's path and its row, leaving only the
        ' second attachment.
        Assert.False(IO.File.Exists(anexos(0).Caminho))
        Assert.Equal({anexos(1).Caminho}, Entidades.Ficha(e1.ID).Anexos.Select(Function(a) a.Caminho))
    End Sub

    <Fact>
    Public Sub U12_MaintainAClientsPriceTables()
        Servico("S1") : Servico("S2")
        ' Additional costs have no business insert call; COD is added raw so the price table can
        ' refer to it.
        Sql("INSERT INTO CustosAdicionais VALUES ('COD', 'Cobrança', 2, 0)")
        Dim peso = Function(preco As Decimal) {New ServicoPrecoPeso With {.Zona = "Z1", .Pacote = "CX", .Peso = 5, .Preco = preco}}.ToList()
        ' S1 gets a discount, one weight step, one additional-weight step and a COD cost of 3.
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "S1", .Desconto = 5, .Pesos = peso(10),
            .PesosAdicionais = peso(1), .CustosAdicionais = {New clsCustosAdicionais With {.CustoAdicional = "COD", .Valor = 3}}.ToList()}, "op")
        TabelaCliente("C1", "S2")
        ' S3 is saved inactive and must appear only in getTabelasInativas.
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "S3", .Ativo = False}, "op")
        Assert.Equal({"S1", "S2", "S3"}, bllUtilizadores.getTabelas("C1").Concat(bllUtilizadores.getTabelasInativas("C1")).Select(Function(t) t.Servico))
        Dim lida = bllServicos.getServicoPesosECustosAdicionais("S1", "C1")
        Assert.Equal((5D, 10D, 1D, "Cobrança"), (lida.Desconto, lida.Pesos.Single().Preco, lida.PesosAdicionais.Single().Preco, lida.CustosAdicionais.Single().Descricao))
        Assert.True(CBool(bllUtilizadores.TemTabelaPrecos("C1", "S1")))
        ' Sets COD on S1 to 4 for every client, with a per-kg value of 0.5, overwriting C1's own
        ' 3.
        bllServicos.AlterarCustoAdicionalValorTodosClientes("S1", "COD", 4, "op", 0.5D)
        Dim custo = bllUtilizadores.ValorCustoAdicional("C1", "S1", "COD")
        Assert.Equal((4D, 0.5D), (custo.Valor, custo.ValorKg))

        ' Copies C1's S1 table to C2 with the value 10 and these flags.
        bllServicos.CopiarTabelas("C1", "C2", {"S1"}.ToList(), True, 0, 10, False, True, True, False, False, "op")
        Dim copia = bllServicos.getServicoPesosECustosAdicionais("S1", "C2")
        ' With these arguments the copied step price 10 becomes 11; the discount and additional
        ' weights are not copied, and the one additional cost is.
        Assert.Equal((11D, 0D, 0, 1), (copia.Pesos.Single().Preco, copia.Desconto, copia.PesosAdicionais.Count, copia.CustosAdicionais.Count))
        bllUtilizadores.EliminarTabelas("C1", "S1", "op")
        Assert.Equal("S2", bllUtilizadores.getTabelas("C1").Single().Servico)
        ' Deleting the S1 table also removes its additional costs for the client.
        Assert.Null(bllUtilizadores.ValorCustoAdicional("C1", "S1", "COD"))
        bllUtilizadores.EliminarTabelasTodas("C1", "op")
        Assert.Empty(bllUtilizadores.getTabelas("C1").Concat(bllUtilizadores.getTabelasInativas("C1")))
        ' Removing all of C1's tables leaves the copy on C2.
        Assert.Single(bllUtilizadores.getTabelas("C2"))
        ' Only a lower bound is checked, because each save, change and delete above writes to the
        ' history.
        Assert.True(CType(bllUtilizadores.getTabelaHistorico(), DataTable).Rows.Count >= 6)
    End Sub

    <Fact>
    Public Sub U13_MaintainAnEntitysPriceTables()
        Servico("S1") : Servico("S2")
        For Each s In {"S1", "S2"}
            ' Entity tables use their own save call but the same step shape as client tables.
            bllServicos.gravarServicoEntidadePesosECustosAdicionaisPrecos(New EntidadeServicoPrecos With {.Cliente = "E1", .Servico = s,
                .Pesos = {New ServicoPrecoPeso With {.Zona = "Z1", .Pacote = "CX", .Peso = 5, .Preco = 7}}.ToList()}, "op")
        Next
        Assert.Equal(7D, Entidades.getServicoPesosECustosAdicionaisEntidade("S2", "E1").Pesos.Single().Preco)
        Entidades.EliminarTabelasEntidade("E1", "S1", "op")
        Assert.Equal("S2", Entidades.getTabelas("E1").Single().Servico)
        ' After deletion the lookup gives Nothing instead of an empty table.
        Assert.Null(Entidades.getServicoPesosECustosAdicionaisEntidade("S1", "E1"))
    End Sub

    <Fact>
    Public Sub U14_PrintAPriceTableAndLogTheEmailedCopy()
        Servico("S1") : Servico("S2")
        PrecoGeral("S2", 5, 9)
        ' S1 has client steps (5 kg 10, 10 kg 15); S2 has only the general price (5 kg 9).
        TabelaCliente("C1", "S1", 5, 10, 10, 15)
        Dim pdf = bllServicos.ImprimirTabela("C1", {"S1", "S2"}.ToList(), "CX", False)
        ' The printed table holds lines for client prices and for general prices, each as package
        ' | weight | price.
        Assert.Contains("CX | 10 | 15", Texto(pdf))
        Assert.Contains("CX | 5 | 9", Texto(pdf))
        Dim id = Guid.NewGuid()
        ' The PDF bytes are stored in the history under the Guid, and InserirLog records the send
        ' against the same ID.
        bllUtilizadores.InserirHistoricoTabelasEmail(id, New SqlTypes.SqlBinary(pdf.PDF), "op", "C1", "c1@x.pt", "S1;S2")
        bllUtilizadores.InserirLog("C1", "c1@x.pt", "S1;S2", "op", id)
        ' The stored document is the same length as the generated PDF.
        Assert.Equal(CLng(pdf.PDF.Length), Sql("SELECT length(Documento) FROM Tabelas_Email_Historico WHERE ID = @p0", id.ToString()))
        Assert.Equal("S1;S2", CStr(Sql("SELECT Servicos FROM Tabelas_Email_Log WHERE ID_Documento = @p0", id.ToString())))
    End Sub

    <Fact>
    Public Sub U15_QuoteAPriceForAShipment()
        ' S1 on the client's table (5 kg 8, 10 kg 12), S2 on the general one (5 kg 10, 10 kg 15, 1/kg above), both to ES; fuel 10% on S1; COD 2.
        Servico("S1") : Servico("S2")
        Cliente("C1")
        For Each s In {"S1", "S2"}
            ' Both services serve ES in zone Z1; FR has no row, which the ver_Precos check later
            ' relies on.
            bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = s, .Pais = "ES", .Cliente = "", .Zona = "Z1"})
        Next
        TabelaCliente("C1", "S1", 5, 8, 10, 12)
        ' S2 gets an empty client table, so its quote must come from the general prices below.
        TabelaCliente("C1", "S2")
        PrecoGeral("S2", 5, 10) : PrecoGeral("S2", 10, 15)
        ' Above the top general step, S2 is priced at 1 per kg.
        bllZona_Preco_KG.Inserir(New clsZona_Preco_KG With {.Servico = "S2", .Zona = "Z1", .Cliente = "", .Pacote = "CX", .Preco = 1})
        TaxasCombustivel.Inserir(Date.Today.AddDays(-1), {New TaxaCombustivel With {.Servico = "S1", .Taxa = 10}}.ToList(), "op", 1.5D)
        ' Two costs exist but the request asks only for COD, so only Cobrança is charged.
        Sql("INSERT INTO CustosAdicionais VALUES ('COD', 'Cobrança', 2, 0), ('DAC', 'Retorno', 1, 0)")

        Dim pedido As New PedidoCotacao With {.Cliente = "C1", .PaisDestino = "ES", .TipoPacote = "CX", .Volumes = 2, .Peso = 3, .Comprimento = 10, .Largura = 10, .Altura = 10, .COD = True}
        ' Quotes are expected in service order, S1 then S2.
        Dim cotacoes = bllUtilizadores.PedirCotacao(pedido)
        Dim c0 = cotacoes(0), c1 = cotacoes(1)
        ' Chargeable weight is 2 volumes x 3 kg = 6, above the 10x10x10 cube's volumetric weight;
        ' 6 kg falls in the 10 kg step, so the price is 12. Fuel 10% adds 1.2 for 13.2, and COD 2
        ' brings the total to 15.2.
        Assert.Equal(("S1", Nothing, 6D, 12D, 1.2D, 13.2D, 15.2D), (c0.Servico, c0.TabelaGeral, c0.PesoTaxavel, c0.Valor, c0.TaxaCombustivel, c0.ValorFinal, c0.ValorTotal))
        ' S2 is priced from the general table and marked "*": the 10 kg step is 15, plus COD 2 for
        ' 17.
        Assert.Equal(("S2", "*", 15D, 17D, "Cobrança"), (c1.Servico, c1.TabelaGeral, c1.Valor, c1.ValorTotal, c1.Extras.Single().Descricao))
        ' 12 kg is above S1's top client step, so S1 gets the error "Não há preço para o peso.";
        ' S2's general table gives 17, which is 15 for 10 kg plus 2 kg at 1 per kg.
        Dim precos = bllServicos.ver_Precos("C1", "ES", "CX", 12, 30, 30, 30, 1)
        Assert.Equal("Não há preço para o peso.", CStr(precos.Rows(0)("Erros")))
        Assert.Equal({12D, 17D}, precos.Rows(1).ItemArray.Skip(5).Take(2).Cast(Of Decimal))
        ' FR has no zone row for either service, so the first row reports the destination error.
        Assert.Equal("O serviço não serve o destino.", CStr(bllServicos.ver_Precos("C1", "FR", "CX", 1, 1, 1, 1, 1).Rows(0)("Erros")))

        ' Without a recipient address the send is refused before anything is built.
        Assert.Equal("Tem de indicar o email para onde de ser enviada a cotação.", Erro(Sub() bllUtilizadores.EnviarPedirCotacao(pedido, cotacoes, "")))
        Assert.Equal("Tem de indicar os valores da cotação.", Erro(Sub() bllUtilizadores.EnviarPedirCotacao(pedido, Nothing, "x@x.pt")))
        Try
            ' The logged-in user supplies the Cc address, so a session is needed for this send
            ' only.
            bllUtilizadores.UtilizadorAtual = bllUtilizadores.Login("C1", "pw")
            bllUtilizadores.EnviarPedirCotacao(pedido, cotacoes, "cliente@x.pt")
        Finally
            bllUtilizadores.UtilizadorAtual = Nothing
        End Try
        Dim email = EmailsEnviados().Single()
        Assert.Contains("To: cliente@x.pt", email)
        Assert.Contains("Cc: C1@x.pt", email)
        ' The body lists the chargeable weight with two decimals.
        Assert.Contains("<td>6.00</td>", Corpo(email))
    End Sub

    <Fact>
    Public Sub U16_ShowAndAcceptTermsAndAlerts()
        Cliente("C1")
        ' Terms and alerts have no business insert call; rows are added raw, with Versao as the
        ' key read back.
        Dim termos = Sub(valores As String) Sql("INSERT INTO TermosEAlertas (Versao, Tipo, Texto, Data) VALUES " & valores)
        termos("('T1', 'Termo', 'Termos v1', '2024-01-01'), ('A1', 'Alerta', 'Greve', '2024-02-01')")
        ' With nothing accepted, both the active terms and the active alert are returned, and the
        ' acceptance check is false.
        Assert.Equal(("Termos v1", "Greve", False), (bllUtilizadores.getTermosAtivos("C1").Texto, bllUtilizadores.getAlertaAtivo("C1").Texto, CBool(bllUtilizadores.ValidarTermosAlertasAtivosClienteAceites("C1"))))
        bllUtilizadores.AceitarTermos("C1") : bllUtilizadores.AceitarAlerta("C1")
        Assert.True(CBool(bllUtilizadores.ValidarTermosAlertasAtivosClienteAceites("C1")))
        ' A newer terms version is pending again after T1 was accepted, and is the only item
        ' returned.
        termos("('T2', 'Termo', 'Termos v2', '2024-03-01')")
        Assert.Equal("T2", bllUtilizadores.getTermosEAlertaAtivos("C1").Single().Versao)
        ' Accepting T2 empties the pending list; the acceptances are kept in the order given.
        bllUtilizadores.AceitarTermoEAlerta("C1", "T2", "1")
        Assert.Empty(bllUtilizadores.getTermosEAlertaAtivos("C1"))
        Dim aceites = bllUtilizadores.FichaTermosEAlertas("C1").TermosEAlertas
        Assert.Equal({"T1", "A1", "T2"}, aceites.Select(Function(t) t.Versao))
        ' The generated acceptance document carries the accepted text.
        Assert.Contains("Termos v2", Texto(bllUtilizadores.GerarAceitacaoTermosEAlertas(aceites.Last())))
    End Sub

    <Fact>
    Public Sub U17_RecordClientSurveyAnswers()
        bllUtilizadores.RegistarResposta("C1", "Sim") : bllUtilizadores.RegistarResposta("C2", "Não")
        ' Answers are kept per client; C2's answer is not returned for C1.
        Assert.Equal("Sim", bllUtilizadores.GetSeClienteResposta("C1").Single().Resposta)
    End Sub

    <Fact>
    Public Sub U18_ShowAClientsWaybillAndPickupHistory()
        ' Reused by both inserts below. VALUES columns are named column1..column3, so "SELECT
        ' column1, *" gives ID and waybill number the same value.
        Dim linhas = " FROM (VALUES (1, '2024-05-02', 'C1'), (2, '2024-05-20', 'C1'), (3, '2024-06-15', 'C1'), (4, '2024-05-03', 'C2'))"
        ' Rows 1 and 2 are C1 in May; 3 is June; 4 is another client, so only two rows fall in the
        ' range.
        Sql("INSERT INTO Cartas_Porte (ID, Carta_Porte, Data, Cliente, Serie, Total_Kgs) SELECT column1, *, 'A', 2.5" & linhas)
        Sql("INSERT INTO Recolhas (Numero, DataRecolhaPedida, Cliente) SELECT *" & linhas)
        ' Two packages on waybill 1 give it two volumes in the second history.
        Sql("INSERT INTO CP_Pacotes (Serie, Carta_Porte, Id_Pacote) VALUES ('A', 1, 1), ('A', 1, 2)")
        Dim de = New Date(2024, 5, 1), ate = New Date(2024, 5, 31)
        Assert.Equal(2, bllUtilizadores.getHistoricoCartasPorte("C1", de, ate).Rows.Count)
        Dim historico = bllUtilizadores.getHistoricoCartasPorte2("C1", de, ate)
        Assert.Equal((2, 2.5D), (historico(0).Volumes, historico(0).Peso))
        ' Pickups use the same rows and range, so only numbers 1 and 2 come back.
        Assert.Equal({"1", "2"}, bllUtilizadores.getHistoricoRecolhas("C1", de, ate).AsEnumerable().Select(Function(r) r("Numero")))
    End Sub

    <Fact>
    Public Sub U19_WarnAboutAnExtendedDeliveryArea()
        ' One warning covers a postcode range with no locality; the other names a locality with no
        ' postcodes.
        Sql("INSERT INTO AvisosAreaEstendida VALUES ('PT', '9000', '9999', NULL, 'Ilhas'), ('PT', NULL, NULL, 'Sagres', 'Remota')")
        ' 9500 is within 9000 to 9999, so only the range warning applies.
        Assert.Equal({"Ilhas"}, bllUtilizadores.getCarregarAvisoExtendAreaUtilizador("9500", "PT", "Funchal"))
        ' The locality matches without regard to case ("SAGRES" against 'Sagres').
        Assert.Equal({"Remota"}, bllUtilizadores.getCarregarAvisoExtendAreaUtilizador("8650", "PT", "SAGRES"))
    End Sub

    <Fact>
    Public Sub U20_ListCarrierAccountsWithACache()
        Sql("INSERT INTO ContasEnvialia (Conta) VALUES ('E1'), ('E2')")
        Sql("INSERT INTO ContasTalnoNix (Conta, AccountCode) VALUES ('T1', 'AC1'), ('T2', 'AC2')")
        ' Lista reads the current rows and fills what ListaCach returns.
        Assert.Equal((2, 2), (bllEnvialia.Lista().Count, TalnoNix.Lista().Count))
        Sql("INSERT INTO ContasEnvialia (Conta) VALUES ('E3')")
        Sql("INSERT INTO ContasTalnoNix (Conta) VALUES ('T3')")
        ' The new rows are not seen by ListaCach, which still holds two of each.
        Assert.Equal((2, 2, "AC2"), (bllEnvialia.ListaCach().Count, TalnoNix.ListaCach().Count, TalnoNix.Ficha("T2").AccountCode))
        ' Calling Lista again reloads, after which ListaCach also shows three.
        Assert.Equal((3, 3), (bllEnvialia.Lista().Count, bllEnvialia.ListaCach().Count))
    End Sub

    <Fact>
    Public Sub U21_MaintainTheServiceCatalogue()
        Servico("S1") : Servico("S2", False)
        ' S3 is the only service flagged for labels and fees, and the only one with another
        ' company.
        bllServicos.Inserir(New clsServicos With {.Servico = "S3", .Descricao = "Aéreo", .Empresa = "DHL", .Ativo = True, .Etiqueta = True, .Taxas = True})
        Sql("INSERT INTO ModosFaturacao VALUES ('P', 'Peso')")
        Sql("INSERT INTO CustosAdicionais VALUES ('COD', 'Cobrança', 2, 0)")
        Dim s1 = bllServicos.Ficha("S1") : s1.Descricao = "Zeta"
        bllServicos.Alterar(s1)
        Assert.Equal("Zeta", bllServicos.Pesquisa_Nome("S1").Descricao)
        ' Lista orders by code, Lista_2 by description: after S1 becomes "Zeta", the order is
        ' Aéreo (S3), S2, Zeta (S1).
        Assert.Equal({"S1", "S2", "S3"}, bllServicos.Lista().Select(Function(s) s.Servico))
        Assert.Equal({"S1", "S2"}, bllServicos.Lista("UPS").Select(Function(s) s.Servico))
        Assert.Equal({"S3", "S2", "S1"}, bllServicos.Lista_2().Select(Function(s) s.Servico))
        ' S2 was saved inactive.
        Assert.Equal({"S1", "S3"}, bllServicos.ListaAtivos().Select(Function(s) s.Servico))
        Assert.Equal({"S3", "S3", "P", "COD"}, {bllServicos.getServicosTaxas().Single().Codigo, bllServicos.getServicosEtiqueta().Single().Servico,
                     bllServicos.getModosFaturacao().Single().ModoFaturacao, bllServicos.getCustosAdicionais().Single().CustoAdicional})
        ' The sort text here is not a plain column name; the test expects the company filter and
        ' paging to work anyway: two UPS services, one per page, with S2 on page 2.
        Dim pagina = bllServicos.Lista(2, 1, "Servico; DROP TABLE Servicos", True, "Empresa", "UPS", "eq")
        Assert.Equal((2, 2, "S2"), (pagina.TotalRegistos, pagina.TotalPaginas, CStr(pagina.Linhas.Rows(0)("Servico"))))
        bllServicos.Eliminar("S2")
        Assert.Null(bllServicos.Ficha("S2"))
    End Sub

    <Fact>
    Public Sub U22_FindTheServicesOpenToAClientOrRoute()
        Servico("S1") : Servico("S2") : Servico("S3", False)
        For Each s In {"S1", "S2", "S3"}
            ' Every service gets a client table, including the inactive S3.
            TabelaCliente("C1", s, 5, 9)
        Next
        ' A pallet extra is recorded only for C1 on S1.
        bllServicos.GravarServicoTipoVolumeExtra(New ServicoTipoVolumeExtra With {.Cliente = "C1", .Servico = "S1", .Pacote = "PAL", .Valor = 20})
        bllServicos.GravarServicoZona(New ServicoZona With {.Servico = "S1", .Zona = "Z1", .Tipo = "N", .Paises = {New ServicoZonaPais With {.Pais = "PT"}}.ToList()})
        ' S2 reaches PT only for postcodes 1000 to 1999.
        bllServicos.GravarServicoZona(New ServicoZona With {.Servico = "S2", .Zona = "Z2", .Tipo = "N", .Paises = {New ServicoZonaPais With {.Pais = "PT", .CodigoPostalInicial = "1000", .CodigoPostalFinal = "1999"}}.ToList()})
        bllZona_Clientes.Inserir(New clsZona_Clientes With {.Servico = "S1", .Cliente = "C1", .Zona = "Z1"})
        ' S3 is inactive and is left out of the active lists, but getServicosCliente still returns
        ' it.
        Assert.Equal({"S1", "S2"}, bllServicos.ListaServicosAtivosCliente("C1").Select(Function(s) s.Servico))
        Assert.Equal("PAL", bllServicos.ListaAtivosETiposDeVolumesCliente("C1")(0).TiposVolumes.Single().Pacote)
        Assert.Equal({"S1", "S2", "S3"}, bllServicos.getServicosCliente("C1").Select(Function(s) s.Servico))
        Assert.Equal(2, bllServicos.Servico_Pais("PT", "C1").Rows.Count)
        Dim servicos = Function(cp As String, atual As String) bllServicos.ServicosPaisCodigoPostal("PT", "PT", "C1", "1100", cp, atual).Select(Function(s) s.Servico)
        ' 1500 is inside S2's range, so both services apply; 4000 is outside it.
        Assert.Equal({"S1", "S2"}, servicos("1500", Nothing))
        Assert.Equal({"S1"}, servicos("4000", Nothing))
        ' Passing the current service S3 adds it to the result although it is inactive and has no
        ' zone.
        Assert.Equal({"S1", "S3"}, servicos("4000", "S3"))
        Assert.Equal(("UPS", "C1"), (bllServicos.ListaEmpresasPrecos("S1", "C1").Single(), bllServicos.getServicoClientesZonas("S1").Single().Cliente))
    End Sub

    <Fact>
    Public Sub U23_ConfigureAService()
        Servico("S1")
        Dim pesos As New ServicoPacotesPesos With {.Servico = "S1", .Pacote = "CX", .Pesos = {0D, 2.5D, -1D, 5D}.ToList()}
        bllServicos.GravarServicoPacotePesos(pesos)
        ' The list is changed on the object itself: zero and negative weights are removed, leaving
        ' 2.5 and 5.
        Assert.Equal({2.5D, 5D}, pesos.Pesos)
        bllServicos.GravarServicoPacotePesos(New ServicoPacotesPesos With {.Servico = "S1", .Pacote = "ENV", .Pesos = {1D}.ToList()})
        ' Deleting the CX package removes its weights; the single ENV weight remains.
        bllServicos.deleteServicoPacote(pesos.ServicoPacote)
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM Servicos_Pacotes_Pesos"))

        Dim zona As New ServicoZona With {.Servico = "S1", .Zona = "Z1", .Tipo = "N", .Paises = {New ServicoZonaPais With {.Pais = "PT"}, New ServicoZonaPais}.ToList()}
        bllServicos.GravarServicoZona(zona)
        ' The country entry with no code is dropped from the passed zone.
        Assert.Single(zona.Paises)
        TabelaCliente("C1", "S1")
        ' A service is listed for a country only once the client has a table and the service has a
        ' zone there.
        Assert.Single(bllServicos.Servico_Pais("PT", "C1").Rows)
        bllServicos.deleteServicoZona(zona.ServicoZona)
        Assert.Empty(bllServicos.Servico_Pais("PT", "C1").Rows)

        Dim extra As New ServicoTipoVolumeExtra With {.Cliente = "", .Servico = "S1", .Pacote = "PAL", .Valor = 10}
        bllServicos.GravarServicoTipoVolumeExtra(extra) : extra.Valor = 12
        ' Saving the same extra again updates its value instead of adding a second row.
        bllServicos.GravarServicoTipoVolumeExtra(extra)
        Assert.Equal(12D, bllServicos.ListaAtivosETiposDeVolumes().Single().TiposVolumes.Single().Valor)
        bllServicos.EliminarServicoTipoVolumeExtra(extra)
        Assert.Empty(bllServicos.ListaAtivosETiposDeVolumes().Single().TiposVolumes)
    End Sub

    <Fact>
    Public Sub ServiceConfiguration_RejectsIncompleteRecords()
        Dim pesos = Function(lista As List(Of Decimal), pacote As String) Erro(Sub() bllServicos.GravarServicoPacotePesos(New ServicoPacotesPesos With {.Pacote = pacote, .Pesos = lista}))
        Assert.Equal("Tem de especificar o tipo de pacote!", pesos({1D}.ToList(), Nothing))
        Assert.Equal("Tem de especificar os pesos!", pesos(Nothing, "CX"))
        ' A list with only zero or negative weights counts as no weights.
        Assert.Equal("Tem de especificar os pesos!", pesos({0D, -2D}.ToList(), "CX"))
        Dim zona = Function(z As ServicoZona) Erro(Sub() bllServicos.GravarServicoZona(z))
        Assert.Equal("Tem de especificar a zona!", zona(New ServicoZona With {.Tipo = "N"}))
        Assert.Equal("Tem de especificar o tipo de zona!", zona(New ServicoZona With {.Zona = "Z1"}))
        Assert.Equal("Tem de especificar os paises!", zona(New ServicoZona With {.Zona = "Z1", .Tipo = "N"}))
        ' A country with an empty code counts as no countries.
        Assert.Equal("Tem de especificar os paises!", zona(New ServicoZona With {.Zona = "Z1", .Tipo = "N", .Paises = {New ServicoZonaPais With {.Pais = ""}}.ToList()}))
    End Sub

    <Fact>
    Public Sub U24_LookUpVolumetricFactorsAndWriteBackWeights()
        Servico("S1") : Servico("S2")
        bllServicos.Inserir(New clsServicos With {.Servico = "D1", .Empresa = "DHL"})
        ' S1 has a C1 value and a value shared by all clients; S2 has only a C2 value; D1 belongs
        ' to another company.
        Sql("INSERT INTO Volumetria VALUES ('S1', 'C1', 0.0003), ('S1', '', 0.00025), ('S2', 'C2', 0.0004), ('D1', '', 0.0005)")
        ' A2 and A3 are for C3, which has no client value; A3 is also on S2, which has no shared
        ' value.
        Sql("INSERT INTO Cartas_Porte (ID, Serie, Carta_Porte, CartaPorte, Num_Carta_Porte_Ext, Cliente, Servico) VALUES ('a', 'A', 1, 'A1', 'X1', 'C1', 'S1'), ('b', 'A', 2, 'A2', 'X2', 'C3', 'S1'), ('c', 'A', 3, 'A3', NULL, 'C3', 'S2')")
        Sql("INSERT INTO CP_Pacotes (Serie, Carta_Porte, Id_Pacote, Peso) VALUES ('A', 1, 1, 1), ('A', 1, 2, 1)")
        Assert.Equal(0.0003D, bllServicos.VolumetriaServicos("C1", "S1").Single().Valor)
        ' D1 is left out because it belongs to DHL.
        Assert.Equal({0.00025D, 0.0003D, 0.0004D}, bllUtilizadores.Lista_Volumetria("UPS").Select(Function(v) v.Valor))
        ' The custom value is found directly or through external number X1; X2's client has none,
        ' so 0 comes back.
        Assert.Equal({0.0003D, 0.0003D, 0D}, {bllServicos.VolumetriaPersonalizadaCliente("C1", "S1"),
                     bllServicos.VolumetriaPersonalizadaClienteCP("X1", Nothing), bllServicos.VolumetriaPersonalizadaClienteCP("X2", Nothing)}.Select(Function(v) CDec(v)))
        ' X1 uses C1's 0.0003; A2 falls back to S1's shared 0.00025; A3 has neither, so it takes
        ' S2's Conversao of 0.0002.
        Assert.Equal({0.0003D, 0.00025D, 0.0002D}, {bllServicos.VolumetriaServicoCliente("X1", Nothing), bllServicos.VolumetriaServicoCliente(Nothing, "A2"),
                     bllServicos.VolumetriaServicoCliente(Nothing, "A3")}.Select(Function(v) CDec(v)))
        bllServicos.UpdateValorVolumetria(0.0003D, "A1", 4.5D)
        ' The weight given is written to each package of waybill A/1: two packages of 2.25 add up
        ' to 4.5, which matches the chargeable weight set above.
        bllServicos.UpdateValorPesoCPPacotes("A", "1", 2.25D)
        Assert.Equal(4.5D, CDec(Sql("SELECT PesoTaxavel FROM Cartas_Porte WHERE CartaPorte = 'A1'")))
        Assert.Equal(4.5D, CDec(Sql("SELECT SUM(Peso) FROM CP_Pacotes WHERE Carta_Porte = 1")))
    End Sub

    <Fact>
    Public Sub U25_ChooseTheUPSAccountForAShipment()
        Sql("INSERT INTO UPS_Contas_Volumetria VALUES ('S1', '1A559W', 0.0002), ('S1', 'Y6W565', 0.00025)")
        ' Rules: ES from 0 to 20 kg goes to one account; S1 from 20 kg up, to any country, goes to
        ' another.
        Sql("INSERT INTO UPS_Contas_Conversao VALUES ('PT', 'ES', NULL, 0, 20, 'Y6W565'), ('PT', NULL, 'S1', 20, NULL, 'CONTA3')")
        Sql("INSERT INTO UPS_CodigosPostaisIC VALUES ('ES', '35000', '35999'), ('ES', '38000', '38999')")
        Assert.Equal(0.00025D, CDec(bllServicos.VolumetriaContasUPS("S1", "Y6W565")))
        Dim conta = Function(destino As String, peso As Decimal) CStr(bllServicos.UPSContaConversao("PT", destino, "S1", "1000", "28001", "CX", "UPS", peso, peso + 1, peso, "1A559W"))
        ' ES at 5 kg hits the first rule; FR at 25 kg hits the S1 rule; FR at 5 kg matches
        ' neither, so the default account passed as the last argument is returned.
        Assert.Equal({"Y6W565", "CONTA3", "1A559W"}, {conta("ES", 5), conta("FR", 25), conta("FR", 5)})
        Assert.NotNull(bllServicos.CodigoPostalIC("38100", "ES"))
        ' 38100 lies in the second range for ES; 28001 lies in neither.
        Assert.Null(bllServicos.CodigoPostalIC("28001", "ES"))
    End Sub

    <Fact>
    Public Sub Percentages_KeepTheirDecimals()
        ' A 10% discount on 6, 9 and 12, and a 15% fuel discount on a rate of 10.
        Servico("S1")
        Cliente("C1", Sub(u) u.Desconto_Taxa_Combustivel = 15)
        bllZonas_Paises.Inserir(New clsZonas_Paises With {.Servico = "S1", .Pais = "ES", .Cliente = "", .Zona = "Z1"})
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "S1", .Desconto = 10,
            .Pesos = {1D, 2D, 3D}.Select(Function(p) New ServicoPrecoPeso With {.Zona = "Z1", .Pacote = "CX", .Peso = p, .Preco = 3 * p + 3}).ToList()}, "op")
        TaxasCombustivel.Inserir(Date.Today.AddDays(-1), {New TaxaCombustivel With {.Servico = "S1", .Taxa = 10}}.ToList(), "op", 1.5D)
        Dim tabela = Texto(bllServicos.ImprimirTabela("C1", {"S1"}.ToList(), "CX", False))
        ' A 10% discount gives 5.4, 8.1 and 10.8; the decimal must not be lost in the printed
        ' table.
        Assert.True({"5.4", "8.1", "10.8"}.All(Function(p) tabela.Contains("| " & p)), tabela)
        ' Rate 10 with the client's 15% discount: 10 x 0.85 = 8.5.
        Assert.Equal(8.5D, bllServicos.TaxaCombustivelServicosCliente("C1", "S1").Single().Valor)
        Dim c = bllUtilizadores.PedirCotacao(New PedidoCotacao With {.Cliente = "C1", .PaisDestino = "ES", .TipoPacote = "CX", .Volumes = 1, .Peso = 1, .Comprimento = 1, .Largura = 1, .Altura = 1}).Single()
        ' 1 kg: 6 less 10% is 5.4; fuel at 8.5% of 5.4 is 0.459, expected as 0.46.
        Assert.Equal((5.4D, 0.46D), (c.Valor, c.TaxaCombustivel))
    End Sub

    <Fact>
    Public Sub U26_LookUpFuelSurcharges()
        Servico("S1") : Servico("S2")
        Cliente("C1", Sub(u) u.Desconto_Taxa_Combustivel = 50)
        ' C1 has its own fuel value of 3 for S2, set in the price table.
        bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = "S2", .TaxaCombustivel = 3}, "op")
        For Each t In {(-30, 6D), (-1, 8D), (10, 20D)}
            ' Rates are dated 30 days ago, yesterday and 10 days ahead; S2 is always S1 plus 2.
            TaxasCombustivel.Inserir(Date.Today.AddDays(t.Item1), {New TaxaCombustivel With {.Servico = "S1", .Taxa = t.Item2}, New TaxaCombustivel With {.Servico = "S2", .Taxa = t.Item2 + 2}}.ToList(), "op", 1.5D)
        Next
        ' The rate in force is yesterday's (8 and 10); the future one is not yet used.
        Assert.Equal({8D, 10D}, bllServicos.TaxaCombustivelServicosGeral("").Select(Function(t) t.Valor))
        ' S1: 8 less C1's 50% is 4. S2 uses C1's own 3 instead of the general 10.
        Assert.Equal({4D, 3D}, bllServicos.TaxaCombustivelServicosCliente("C1", Nothing).Select(Function(t) t.Valor))
        ' C2 has no discount, so S1 stays at 8.
        Assert.Equal({8D}, bllServicos.TaxaCombustivelServicosCliente("C2", "S1").Select(Function(t) t.Valor))
    End Sub

    <Fact>
    Public Sub U27_MaintainCompanies()
        bllEmpresas.Inserir(New clsEmpresas With {.Empresa = "UPS", .Nome = "United"})
        bllEmpresas.Inserir(New clsEmpresas With {.Empresa = "DHL", .Nome = "Dhl"})
        bllEmpresas.Inserir(New clsEmpresas With {.Empresa = "OLD", .Ativo = False})
        Servico("S1")
        ' Only service 11 is marked for tracking.
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "11", .Seguimento = True})
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "65"})
        Dim dhl = bllEmpresas.Ficha("DHL") : dhl.Nome = "DHL Express"
        bllEmpresas.Alterar(dhl)
        ' Lista includes the inactive company and orders by code.
        Assert.Equal({"DHL", "OLD", "UPS"}, bllEmpresas.Lista().Select(Function(e) e.Empresa))
        Assert.Equal({"DHL Express", "United"}, bllEmpresas.ListaAtivas().Select(Function(e) e.Nome))
        ' Expected to start with a blank entry ahead of the active companies.
        Assert.Equal({"", "DHL", "UPS"}, bllEmpresas.ListaAtivasTodas().Select(Function(e) e.Empresa))
        ' Only UPS is expected, the only company given company services here, and only its
        ' tracking service 11.
        Assert.Equal(("UPS", "11"), (bllEmpresas.ListaEmpresasAtivas().Single().Empresa, bllEmpresas.getEmpresaServicosSeguimento("UPS").Single().Codigo))
        bllEmpresas.Eliminar("OLD")
        Assert.Null(bllEmpresas.Ficha("OLD"))
    End Sub

    <Fact>
    Public Sub U28_MaintainACompanysServices()
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "11", .Descricao = "Standard"})
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "UPS", .Servico = "65"})
        bllEmpresa_Servicos.Inserir(New clsEmpresa_Servicos With {.Empresa = "DHL", .Servico = "11", .Descricao = "Outro"})
        ' Company services are keyed by company and code together.
        Dim s = bllEmpresa_Servicos.Ficha("UPS", "65") : s.Descricao = "Saver"
        bllEmpresa_Servicos.Alterar(s)
        Assert.Equal({"Standard", "Saver"}, bllEmpresa_Servicos.Lista("UPS").Select(Function(x) x.Descricao))
        bllEmpresa_Servicos.Eliminar("UPS", "11")
        Assert.Null(bllEmpresa_Servicos.Ficha("UPS", "11"))
        ' Deleting UPS 11 leaves DHL's service with the same code.
        Assert.Equal("Outro", bllEmpresa_Servicos.Ficha("DHL", "11").Descricao)
    End Sub

End Class
