''' <summary>
''' What a front end does most, through the BLL's public calls: reference data, a client's login, two waybills (one in-house,
''' one through the Envialia carrier stand-in), the list, a state change, tracking and a label PDF.
''' </summary>
Module Program

    Sub Main()
        ' Each run gets a fresh folder named with a GUID, so the example starts from an empty
        ' database file.
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), "transportes-exemplo-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(pasta)
        ' The connection string is set before any of the BLL calls below.
        Environment.SetEnvironmentVariable("TRANSPORTES_DB", "Data Source=" & IO.Path.Combine(pasta, "Transportes.db"))

        ' Reference data: PT and the two postal codes that NovaCarta uses for the sender (Porto)
        ' and the recipient (Lisboa).
        bllPaises.Inserir(New clsPaises With {.Pais = "PT", .Nome = "Portugal"})
        bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "1000-001", .Localidade = "Lisboa"})
        bllCodigos_Postais.Inserir(New clsCodigos_Postais With {.Pais = "PT", .Codigo_Postal = "4000-001", .Localidade = "Porto"})
        bllSeries.Inserir(New clsSeries With {.Serie = "A", .Descricao = "Cartas de porte"})
        ' EXP is filed under Empresa TRANS and ENV under ENVIA. Both get the same limits, a PT
        ' zone and a price record for client C1.
        For Each servico In {"EXP", "ENV"}
            bllServicos.Inserir(New clsServicos With {.Servico = servico, .Empresa = If(servico = "EXP", "TRANS", "ENVIA"), .ServicoInterno = "EXP", .Ativo = True,
                .N_Volumes_MAX = 5, .Peso_Max = 30, .Volumetria_MAX = 1, .Largura_MAX = 2, .Comprimento_MAX = 2, .Altura_MAX = 2,
                .Perimetro = 3, .PerimetroMAX = 3, .Peso_Max_CP = 100, .Volumetria_Max_CP = 2, .Conversao = 250})
            bllServicos.GravarServicoZona(New ServicoZona With {.Servico = servico, .Zona = "PT", .Tipo = "Nacional",
                .Paises = New List(Of ServicoZonaPais) From {New ServicoZonaPais With {.Pais = "PT"}}})
            bllServicos.gravarServicoClientePesosECustosAdicionaisPrecos(New ClienteServicoPrecos With {.Cliente = "C1", .Servico = servico}, "exemplo")
        Next
        ' The record carries no Password, so Reset_Password then sets the one that Login uses.
        bllUtilizadores.Inserir(New clsUtilizadores With {.Username = "C1", .Nome = "Livraria Central", .Filial = "LIS", .Particular = False,
            .AgenciaEnvialia = "AG1", .CodigoClienteEnvialia = "E1"})
        bllUtilizadores.Reset_Password("C1", "segredo")

        Dim cliente = bllUtilizadores.Login("C1", "segredo", "Exemplo", "1.0")
        Console.WriteLine($"Sessão: {cliente.Username} ({cliente.Nome})")

        ' Creates one waybill per service; cartas(1) goes on ENV, the service filed under ENVIA.
        Dim cartas = {NovaCarta("EXP"), NovaCarta("ENV")}
        For Each umaCarta In cartas
            bllCartas_Porte.Inserir(umaCarta)
        Next
        For Each linha As DataRow In bllCartas_Porte.Abertas("C1").Rows
            Console.WriteLine($"Aberta: {linha("CartaPorte")} {linha("Servico")} {linha("NomeDestinatario")}")
        Next
        ' Read from the waybill object after Inserir has run.
        Console.WriteLine($"Envialia: {cartas(1).Num_Carta_Porte_Ext}")

        ' AlterarEstado and Carta_Porte_Etiqueta take Carta_Porte with series "A", while
        ' TrackingAWB takes the CartaPorte property.
        bllCartas_Porte.AlterarEstado(cartas(0).Carta_Porte, "A", "Em distribuição", "Saiu para entrega", "C1")
        For Each umEstado In bllCartas_Porte.TrackingAWB(cartas(0).CartaPorte)
            Console.WriteLine($"Tracking {cartas(0).CartaPorte}: {umEstado.Estado} {umEstado.Observacoes}")
        Next

        Dim etiqueta = IO.Path.Combine(pasta, "etiqueta.pdf")
        ' Only the PDF of the first label returned is written.
        IO.File.WriteAllBytes(etiqueta, bllCartas_Porte.Carta_Porte_Etiqueta(cartas(0).Carta_Porte, "A", FormatoEtiqueta.A6, 1)(0).PDF)
        Console.WriteLine($"Etiqueta: {etiqueta}")
    End Sub

    Private Function NovaCarta(Servico As String) As clsCartas_Porte
        Dim umaCarta As New clsCartas_Porte With {.Cliente = "C1", .Utilizador = "C1", .Servico = Servico, .Tipo_Pacote = "CX",
            .NomeRemetente = "Livraria Central", .Morada1Remetente = "Rua 1", .CodigoPostalRemetente = "4000-001", .CidadeRemetente = "Porto",
            .PaisRemetente = "PT", .TelefoneRemetente = "220000000", .NomeDestinatario = "Ana Sousa", .Morada1Destinatario = "Rua 2",
            .CodigoPostalDestinatario = "1000-001", .CidadeDestinatario = "Lisboa", .PaisDestinatario = "PT", .TelefoneDestinatario = "210000000"}
        ' One package with weight 2 and dimensions 0.3 × 0.2 × 0.3 (a volume of 0.018), well under
        ' the Peso_Max 30 and Volumetria_MAX 1 set in Main.
        umaCarta.Pacotes.Add(New clsCP_Pacotes With {.Id_Pacote = 1, .Descricao = "Livros", .Peso = 2, .Altura = 0.3D, .Largura = 0.2D, .Comprimento = 0.3D})
        Return umaCarta
    End Function

End Module
