Imports Microsoft.Data.Sqlite

Public Class CartasPorteTests
    Inherits BaseDados

    Private Shared ReadOnly Empresas As New Dictionary(Of String, String) From {
        {"EXP", "TRANS"}, {"UPSX", "UPS"}, {"ENV", "ENVIA"}, {"TIP", "TIPSA"}, {"CTT", "CTTEX"},
        {"ONT", "ONTIM"}, {"SVX", "SV"}, {"COR", "CORRE"}, {"NAU", "NAUTI"}}

    ''' <summary>
    ''' Reference data every waybill needs, through the other areas' BLL calls: series "A", two PT postcodes, a service
    ''' per carrier (zone PT, the client's table), client C1 (branch LIS, carrier accounts, volumetric factor 200 on EXP)
    ''' and the UPS accounts (no BLL call writes those).
    ''' </summary>
    Private Sub Preparar()
        bllSeries.Inserir(New clsSeries With {.Serie = "A", .Descricao = "Cartas de porte"})
        For Each cp In {"1000-001", "4000-001"}
            bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = cp, .Localidade = "Cidade"})
        Next
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C1", .Nome = "Cliente Um", .Filial = "LIS", .Particular = False,
            .AgenciaEnvialia = "AG1", .CodigoClienteEnvialia = "E1", .AgenciaTipsa = "T1", .CodigoClienteTipsa = "TC1", .CTTExpressoConta = "CTT1"})
        For Each s In Empresas
            bllServicos.Inserir(New clsServicos With {.Servico = s.Key, .Empresa = s.Value, .Empresa_Servico = "65", .ServicoInterno = s.Key,
                .Ativo = True, .Cobranca = True, .N_Volumes_MAX = 5, .Conversao = 250, .Peso_Max = 30, .Volumetria_MAX = 1, .Largura_MAX = 2,
                .Comprimento_MAX = 2, .Altura_MAX = 2, .PerimetroFormulaCalculo = PerimetroFormulasCalculo.SomaArestas, .Perimetro = 3,
                .PerimetroMAX = 3, .Peso_Max_CP = 100, .Volumetria_Max_CP = 2})
            bllServicos.GravarServicoZona(New ServicoZona With {.Servico = s.Key, .Zona = "PT", .Tipo = "Nacional",
                .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}}})
            bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = s.Key, .TaxaCombustivel = 5}, "op")
        Next
        Sql("INSERT INTO Volumetria (Servico, Cliente, Valor) VALUES ('EXP', 'C1', 200)")
        Sql("INSERT INTO ContasUPS (Conta, CodigoPostal, Pais) VALUES ('1A559W', '1000-001', 'PT'), ('Y6W565', '4000-001', 'PT')")
        Sql("INSERT INTO ContasCTTExpresso (Conta, AuthenticationID, ClientId, ContractId, UserID) VALUES ('CTT1', '" & Guid.Empty.ToString() & "', 'CL', 'CO', 7)")
        bllCartas_Porte.ContasUPS = Nothing
    End Sub

    ''' <summary>A waybill from Porto to Lisbon with the given number of 0.5 × 0.4 × 0.3 packages of 2 kg.</summary>
    Private Shared Function NovaCarta(Servico As String, Optional Pacotes As Integer = 2) As clsCartas_Porte
        Dim umaCarta As New clsCartas_Porte With {.Cliente = "C1", .Utilizador = "C1", .Servico = Servico, .Tipo_Pacote = "CX",
            .NomeRemetente = "Loja", .Morada1Remetente = "Rua 1", .CodigoPostalRemetente = "4000-001", .CidadeRemetente = "Porto",
            .PaisRemetente = "PT", .TelefoneRemetente = "220 000 000", .EmailRemetente = "loja@exemplo.pt",
            .NomeDestinatario = "Ana", .Morada1Destinatario = "Rua 2", .CodigoPostalDestinatario = "1000-001", .CidadeDestinatario = "Lisboa",
            .PaisDestinatario = "PT", .TelefoneDestinatario = "210000000", .EmailDestinatario = "ana@exemplo.pt", .ReferenciaCliente = "REF" & Servico,
            .PagamentoPortes = PagamentoPortesTipo.Pago, .PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Destinatario,
            .ContaTerceiros = "1A559W", .ContaTerceirosCodigoPostal = "1000-001", .ContaTerceirosPais = "PT"}
        For i = 1 To Pacotes
            umaCarta.Pacotes.Add(New clsCP_Pacotes With {.Descricao = "Livros", .Peso = 2, .Altura = 0.5D, .Largura = 0.4D, .Comprimento = 0.3D})
        Next
        Return umaCarta
    End Function

    Private Function Sql(comando As String) As Object
        Using con As New SqliteConnection(Environment.GetEnvironmentVariable("TRANSPORTES_DB")), cmd = con.CreateCommand()
            con.Open()
            cmd.CommandText = comando
            Dim valor = cmd.ExecuteScalar()
            Return If(TypeOf valor Is DBNull, Nothing, valor)
        End Using
    End Function

    Private Function Etiquetas(umaCarta As clsCartas_Porte) As String
        Return CStr(Sql($"SELECT group_concat(Pacote || ':' || Tipo || ':' || (Etiqueta <> '') || ':' || Carta_Porte_Ext, ' ') FROM Etiquetas WHERE Carta_Porte = '{umaCarta.ID}'"))
    End Function

    <Fact>
    Public Sub W1_CreateAWaybill()
        Preparar()
        Dim a = NovaCarta("EXP"), b = NovaCarta("EXP", 1)
        bllCartas_Porte.Inserir(a)
        bllCartas_Porte.Inserir(b)

        Assert.Equal({"A", "A"}, {a.Serie, b.Serie})
        Assert.Equal({1, 2}, {a.Carta_Porte, b.Carta_Porte})
        Assert.True(Guid.TryParse(a.ID, Nothing))
        Assert.Equal("LIS", a.FilialDestino)
        Dim pacotes = bllCP_Pacotes.Lista(1, "A")
        Assert.Equal(New Short() {1, 2}, pacotes.Select(Function(p) p.Id_Pacote).ToArray())
        Assert.All(pacotes, Sub(p) Assert.Equal(12D, p.PesoV))
        Assert.Equal(24D, CDec(Sql("SELECT PesoTaxavel FROM Cartas_Porte WHERE Carta_Porte = 1")))
        Assert.Equal(5D, a.Taxa_Combustivel)

        Dim manual = NovaCarta("EXP")
        manual.Serie = "A"
        manual.Carta_Porte = 2
        Dim erro = Assert.Throws(Of Exception)(Sub() bllCartas_Porte.InserirManual(manual))
        Assert.Equal("A carta de porte A2 já existe.", erro.Message)
    End Sub

    <Theory>
    <InlineData("UPSX", "UPS", "1:2:1 2:2:1")>
    <InlineData("ENV", "ENVIA", "1:0:0 2:0:0")>
    <InlineData("TIP", "TIPSA", "1:1:0 2:1:0")>
    <InlineData("CTT", "CTTEX", "1:1:0 2:1:0")>
    <InlineData("NAU", "NAUTI", "1:0:0 2:0:0")>
    Public Sub W1_CreateAWaybillWithACarrierAndItsLabels(Servico As String, Empresa As String, Rotulos As String)
        Preparar()
        Dim umaCarta = NovaCarta(Servico)
        bllCartas_Porte.Inserir(umaCarta)

        Dim guardada = bllCartas_Porte.Ficha(umaCarta.Carta_Porte, "A")
        Assert.Equal(Empresa, guardada.Empresa_Externa)
        Assert.False(String.IsNullOrEmpty(guardada.Num_Carta_Porte_Ext))
        Assert.Equal(umaCarta.Num_Carta_Porte_Ext, guardada.Num_Carta_Porte_Ext)
        Assert.Equal(String.Join(" ", Rotulos.Split(" "c).Select(Function(r) r & ":" & umaCarta.Num_Carta_Porte_Ext & "00" & r(0))), Etiquetas(umaCarta))
    End Sub

    <Fact>
    Public Sub W1_CreateAWaybillMarkedAtOntimeSvAndCorreos()
        Preparar()
        Dim ontime = NovaCarta("ONT"), sv = NovaCarta("SVX", 1), correos = NovaCarta("COR")
        For Each umaCarta In {ontime, sv, correos}
            bllCartas_Porte.Inserir(umaCarta)
        Next

        Assert.Equal(2L, Sql($"SELECT COUNT(*) FROM CP_Pacotes_Documentados WHERE Empresa = 'ONTIM' AND Carta_Porte = {ontime.Carta_Porte}"))
        Assert.Equal(1L, Sql($"SELECT COUNT(*) FROM CP_Pacotes_Documentados WHERE Empresa = 'SV' AND Carta_Porte = {sv.Carta_Porte}"))
        Assert.StartsWith("OT", bllCartas_Porte.Ficha(ontime.Carta_Porte, "A").Num_Carta_Porte_Ext)
        Assert.Equal({correos.Num_Carta_Porte_Ext & "001", correos.Num_Carta_Porte_Ext & "002"},
                     bllCP_Pacotes.Lista(correos.Carta_Porte, "A").Select(Function(p) p.BarCode).ToArray())
        bllCartas_Porte.AlterarCorreos(1, CStr(correos.Carta_Porte), "A", "PQ-MANUAL")
        Assert.Equal("PQ-MANUAL", bllCP_Pacotes.Lista(correos.Carta_Porte, "A")(0).BarCode)
    End Sub

End Class
