''' <summary>
''' Reads and writes the service catalogue (Servicos) and its related tables: client links, zones
''' with their countries and postcode ranges, packages with weights, extra volume types, volumetric
''' factors, UPS account rules and fuel rates. One shared instance is handed out by GetInstance. The
''' Colunas array drives both the insert and update statements and the whitelist of sortable and
''' searchable fields in the paged Lista. The zone test is a single SQL fragment formatted with a
''' parameter suffix, so the same check serves a plain country lookup and an origin plus destination
''' route. Saves of zones and packages write the header first, then delete and re-insert its detail
''' rows inside EmTransacao.
''' </summary>
Public Class dalServicos
    Inherits dalBase

    ''' <summary>
    ''' Created once when the type is first used; GetInstance always returns this same object.
    ''' </summary>
    Private Shared ReadOnly Instancia As New dalServicos

    Public Shared Function GetInstance() As dalServicos
        Return Instancia
    End Function

    Private Shared ReadOnly Colunas As String() = {"Descricao", "Empresa", "Empresa_Servico", "ServicoInterno", "ContaUPS", "ModoFaturacao", "Ativo",
        "Entrega_Sabado", "Cobranca", "CobrancaDinheiro", "DAC", "Seguro", "Recolha_Entrega", "AgendamentoEntrega", "AgendamentoRecolha", "ForcaMedidas",
        "Etiqueta", "Taxas", "N_Volumes_MAX", "Conversao", "Peso_Max", "Volumetria_MAX", "Largura_MAX", "Comprimento_MAX", "Altura_MAX",
        "PerimetroFormulaCalculo", "Perimetro", "PerimetroMAX", "Peso_Max_CP", "Volumetria_Max_CP"}

    Public Sub Inserir(umServico As clsServicos)
        ' Builds "INSERT INTO Servicos (Servico, Descricao, Empresa, ...) VALUES (@Servico,
        ' @Descricao, @Empresa, ...)" in the order of Colunas.
        Executar("INSERT INTO Servicos (Servico, " & String.Join(", ", Colunas) & ") VALUES (@Servico, @" & String.Join(", @", Colunas) & ")", umServico)
    End Sub

    Public Sub Alterar(umServico As clsServicos)
        ' Builds "SET Descricao = @Descricao, Empresa = @Empresa, ..."; the key Servico is only
        ' matched, never changed.
        Executar("UPDATE Servicos SET " & String.Join(", ", Colunas.Select(Function(c) c & " = @" & c)) & " WHERE Servico = @Servico", umServico)
    End Sub

    Public Sub Eliminar(Servico As String)
        ' Deletes only the Servicos row; client links, zones and price tables of the service are
        ' not touched here.
        Executar("DELETE FROM Servicos WHERE Servico = @Servico", "Servico", Servico)
    End Sub

    Public Function Ficha(Servico As String) As clsServicos
        Return FichaDe(Of clsServicos)("SELECT * FROM Servicos WHERE Servico = @Servico", "Servico", Servico)
    End Function

    Public Function Lista() As List(Of clsServicos)
        Return ListaDe(Of clsServicos)("SELECT * FROM Servicos ORDER BY Servico")
    End Function

    Public Function Lista(Empresa As String) As List(Of clsServicos)
        Return ListaDe(Of clsServicos)("SELECT * FROM Servicos WHERE Empresa = @Empresa ORDER BY Servico", "Empresa", Empresa)
    End Function

    ''' <summary>The services ordered by description.</summary>
    Public Function Lista_2() As List(Of clsServicos)
        ' Ties in Descricao fall back to the service code, so the order is stable.
        Return ListaDe(Of clsServicos)("SELECT * FROM Servicos ORDER BY Descricao, Servico")
    End Function

    Public Function ListaAtivos() As List(Of clsServicos)
        Return ListaDe(Of clsServicos)("SELECT * FROM Servicos WHERE Ativo = 1 ORDER BY Servico")
    End Function

    ''' <summary>
    ''' Both the service itself and the client's link to it must be active.
    ''' </summary>
    Private Const SqlAtivosCliente As String = "SELECT s.* FROM Servicos s JOIN Clientes_Servicos c ON c.Servico = s.Servico " &
        "WHERE s.Ativo = 1 AND c.Ativo = 1 AND c.Cliente = @Cliente ORDER BY s.Servico"

    Public Function ListaServicosAtivosCliente(Cliente As String) As List(Of clsServicos)
        Return ListaDe(Of clsServicos)(SqlAtivosCliente, "Cliente", Cliente)
    End Function

    ''' <summary>Services with the extra volume types that each allows (the general ones, Cliente = '').</summary>
    Private Shared Function ComTiposVolumes(servicos As List(Of clsServicos), Cliente As String) As List(Of clsServicos)
        ' Runs one query per service and fills TiposVolumes on the given objects, returning the
        ' same list. Cliente '' selects the general rows.
        For Each s In servicos
            s.TiposVolumes = ListaDe(Of ServicoTipoVolumeExtra)("SELECT * FROM Clientes_TiposVolumesExtras WHERE Servico = @Servico AND Cliente = @Cliente " &
                                                                "ORDER BY Pacote", "Servico", s.Servico, "Cliente", Cliente)
        Next
        Return servicos
    End Function

    Public Function ListaAtivosETiposDeVolumes() As List(Of clsServicos)
        Return ComTiposVolumes(ListaAtivos(), "")
    End Function

    Public Function ListaAtivosETiposDeVolumesCliente(Cliente As String) As List(Of clsServicos)
        ' Uses the client's own extra volume rows, not the general ones.
        Return ComTiposVolumes(ListaServicosAtivosCliente(Cliente), Cliente)
    End Function

    Public Function ListaEmpresasPrecos(Servico As String, Cliente As String) As List(Of String)
        ' Counts a company when the service has prices either of its own for the client or general
        ' ones (Cliente '').
        Return Textos("SELECT DISTINCT s.Empresa FROM Servicos s JOIN Zonas_Precos p ON p.Servico = s.Servico WHERE s.Servico = @Servico " &
                      "AND p.Cliente IN (@Cliente, '') ORDER BY s.Empresa", "Servico", Servico, "Cliente", Cliente)
    End Function

    Public Function Lista(Pagina As Short, Tamanho As Short, Campo_Ordenacao As String, Ordem As Boolean, Pesquisa_Campo As String,
                          Pesquisa_Texto As String, Pesquisa_Condicao As String) As clsJQLista
        ' Only these names are ever concatenated into the SQL, compared case-insensitively, so any
        ' other sort or search field is ignored.
        Dim validas = Colunas.Append("Servico").ToList()
        ' Ordem True gives ascending order; an unknown sort field falls back to Servico.
        Dim ordenacao = If(validas.Contains(Campo_Ordenacao, StringComparer.OrdinalIgnoreCase), Campo_Ordenacao, "Servico") & If(Ordem, " ASC", " DESC")
        Dim filtro = ""
        ' An unrecognised search field leaves filtro empty, so every row is counted and listed.
        If validas.Contains(Pesquisa_Campo, StringComparer.OrdinalIgnoreCase) Then
            ' "eq" tests equality, "ne" inequality, and "bw" begins-with, so "EX" becomes LIKE
            ' 'EX%'. Any other condition searches for the text anywhere in the field.
            Select Case Pesquisa_Condicao
                Case "eq" : filtro = " WHERE " & Pesquisa_Campo & " = @Texto"
                Case "ne" : filtro = " WHERE " & Pesquisa_Campo & " <> @Texto"
                Case "bw" : filtro = " WHERE " & Pesquisa_Campo & " LIKE @Texto || '%'"
                Case Else : filtro = " WHERE " & Pesquisa_Campo & " LIKE '%' || @Texto || '%'"
            End Select
        End If
        ' The count uses the same filter as the page query, so the page totals match the rows
        ' shown.
        Dim total = CInt(Escalar("SELECT COUNT(*) FROM Servicos" & filtro, "Texto", Pesquisa_Texto))
        ' A size of zero or below becomes 1, which keeps the page arithmetic from dividing by
        ' zero.
        Dim tamanhoPagina = Math.Max(1, CInt(Tamanho))
        ' For 45 rows of 20 per page, TotalPaginas is Ceiling(2.25) = 3, and page 3 starts at
        ' offset 40. Page 0 or below reads from offset 0, while Pagina is reported back as given.
        Return New clsJQLista With {
            .Pagina = Pagina, .TotalRegistos = total, .TotalPaginas = CInt(Math.Ceiling(total / tamanhoPagina)),
            .Linhas = Tabela("SELECT * FROM Servicos" & filtro & " ORDER BY " & ordenacao & " LIMIT @Tamanho OFFSET @Inicio",
                             "Texto", Pesquisa_Texto, "Tamanho", tamanhoPagina, "Inicio", Math.Max(0, Pagina - 1) * tamanhoPagina)}
    End Function

    Public Function Pesquisa_Nome(Servico As String) As clsSimples
        ' Aliases Servico as Codigo to fill clsSimples.
        Return FichaDe(Of clsSimples)("SELECT Servico AS Codigo, Descricao FROM Servicos WHERE Servico = @Servico", "Servico", Servico)
    End Function

    Public Function getServicosTaxas() As List(Of clsSimples)
        Return ListaDe(Of clsSimples)("SELECT Servico AS Codigo, Descricao FROM Servicos WHERE Taxas = 1 ORDER BY Servico")
    End Function

    Public Function getServicosEtiqueta() As List(Of clsEtiquetaDevolucao)
        ' Only active services flagged for labels are listed.
        Return ListaDe(Of clsEtiquetaDevolucao)("SELECT Servico, Descricao FROM Servicos WHERE Etiqueta = 1 AND Ativo = 1 ORDER BY Servico")
    End Function

    Public Function getModosFaturacao() As List(Of ModoFaturacao)
        Return ListaDe(Of ModoFaturacao)("SELECT * FROM ModosFaturacao ORDER BY ModoFaturacao")
    End Function

    Public Function getCustosAdicionais() As List(Of ServicoCustoAdicional)
        Return ListaDe(Of ServicoCustoAdicional)("SELECT * FROM CustosAdicionais ORDER BY CustoAdicional")
    End Function

    Public Function getServicosCliente(Cliente As String) As List(Of clsClienteServico)
        ' The inner join drops client links whose service is missing from Servicos.
        Return ListaDe(Of clsClienteServico)("SELECT c.Cliente, c.Servico, s.Descricao, c.Ativo, c.Desconto FROM Clientes_Servicos c " &
                                             "JOIN Servicos s ON s.Servico = c.Servico WHERE c.Cliente = @Cliente ORDER BY c.Servico", "Cliente", Cliente)
    End Function

    Public Function getServicoClientesZonas(servico As String) As List(Of clsZona_Clientes)
        Return ListaDe(Of clsZona_Clientes)("SELECT * FROM Zona_Clientes WHERE Servico = @Servico ORDER BY Cliente", "Servico", servico)
    End Function

    Private Const SqlZonaPais As String = "SELECT 1 FROM Servicos_Zonas z JOIN Servicos_Zonas_Paises p ON p.ServicoZona = z.ServicoZona " &
        "WHERE z.Servico = s.Servico AND p.Pais = @Pais{0} AND (p.CodigoPostalInicial IS NULL OR @CodigoPostal{0} IS NULL OR @CodigoPostal{0} BETWEEN p.CodigoPostalInicial AND p.CodigoPostalFinal)"

    ''' <summary>
    ''' With an empty suffix and CodigoPostal Nothing, the postcode test always passes, so only the
    ''' country decides.
    ''' </summary>
    Public Function Servico_Pais(Pais As String, Cliente As String) As DataTable
        Return Tabela("SELECT s.Servico, s.Descricao FROM Servicos s JOIN Clientes_Servicos c ON c.Servico = s.Servico AND c.Cliente = @Cliente " &
                      "WHERE s.Ativo = 1 AND c.Ativo = 1 AND EXISTS (" & String.Format(SqlZonaPais, "") & ") ORDER BY s.Servico",
                      "Pais", Pais, "Cliente", Cliente, "CodigoPostal", Nothing)
    End Function

    ''' <summary>The client's active services whose zones cover the origin and the destination (country, and postcode range where one is set).</summary>
    Public Function ServicosPaisCodigoPostal(PaisOrigem As String, PaisDestino As String, Cliente As String, CodigoPostalOrigem As String,
                                             CodigoPostalDestino As String, ServicoAtual As String) As List(Of clsServicos)
        ' ServicoAtual sits outside the active and route tests, so it is listed whenever the
        ' client has a link to it, even if inactive or not covering the route. The join still
        ' requires that link.
        Return ListaDe(Of clsServicos)("SELECT s.* FROM Servicos s JOIN Clientes_Servicos c ON c.Servico = s.Servico AND c.Cliente = @Cliente " &
            "WHERE (s.Ativo = 1 AND c.Ativo = 1 AND EXISTS (" & String.Format(SqlZonaPais, "Origem") & ") AND EXISTS (" & String.Format(SqlZonaPais, "Destino") & ")) " &
            "OR s.Servico = @ServicoAtual ORDER BY s.Servico",
            "Cliente", Cliente, "PaisOrigem", PaisOrigem, "PaisDestino", PaisDestino, "CodigoPostalOrigem", CodigoPostalOrigem,
            "CodigoPostalDestino", CodigoPostalDestino, "ServicoAtual", ServicoAtual)
    End Function

    Public Sub GravarServicoPacotePesos(umRegisto As ServicoPacotesPesos)
        EmTransacao(Sub()
                        ' ServicoPacote 0 means a new package. The key from RETURNING is written
                        ' back into umRegisto, so the weight inserts below pick up the new key.
                        If umRegisto.ServicoPacote = 0 Then
                            umRegisto.ServicoPacote = CLng(Escalar("INSERT INTO Servicos_Pacotes (Servico, Pacote) VALUES (@Servico, @Pacote) RETURNING ServicoPacote", umRegisto))
                        Else
                            Executar("UPDATE Servicos_Pacotes SET Servico = @Servico, Pacote = @Pacote WHERE ServicoPacote = @ServicoPacote", umRegisto)
                            ' An existing package loses all its weights before the list is
                            ' re-inserted. Pesos must not be Nothing, since For Each over Nothing
                            ' throws.
                            Executar("DELETE FROM Servicos_Pacotes_Pesos WHERE ServicoPacote = @ServicoPacote", umRegisto)
                        End If
                        For Each p In umRegisto.Pesos
                            ' Each weight value is passed as @Peso, and the package key comes from
                            ' umRegisto.
                            Executar("INSERT INTO Servicos_Pacotes_Pesos (ServicoPacote, Peso) VALUES (@ServicoPacote, @Peso)", "Peso", p, umRegisto)
                        Next
                    End Sub)
    End Sub

    Public Sub deleteServicoPacote(ServicoPacote As Long)
        EmTransacao(Sub()
                        ' Weights go before the package row that they belong to.
                        Executar("DELETE FROM Servicos_Pacotes_Pesos WHERE ServicoPacote = @ID", "ID", ServicoPacote)
                        Executar("DELETE FROM Servicos_Pacotes WHERE ServicoPacote = @ID", "ID", ServicoPacote)
                    End Sub)
    End Sub

    Public Sub GravarServicoZona(umRegisto As ServicoZona)
        EmTransacao(Sub()
                        ' Same new-or-update rule as packages: key 0 inserts and writes the
                        ' returned key back, any other key updates and clears the countries.
                        If umRegisto.ServicoZona = 0 Then
                            umRegisto.ServicoZona = CLng(Escalar("INSERT INTO Servicos_Zonas (Servico, Zona, Tipo) VALUES (@Servico, @Zona, @Tipo) RETURNING ServicoZona", umRegisto))
                        Else
                            Executar("UPDATE Servicos_Zonas SET Servico = @Servico, Zona = @Zona, Tipo = @Tipo WHERE ServicoZona = @ServicoZona", umRegisto)
                            Executar("DELETE FROM Servicos_Zonas_Paises WHERE ServicoZona = @ServicoZona", umRegisto)
                        End If
                        For Each p In umRegisto.Paises
                            ' ServicoZona is passed explicitly from umRegisto, so each country row
                            ' carries the zone's current key.
                            Executar("INSERT INTO Servicos_Zonas_Paises (ServicoZona, Pais, CodigoPostalInicial, CodigoPostalFinal) " &
                                     "VALUES (@ServicoZona, @Pais, @CodigoPostalInicial, @CodigoPostalFinal)", "ServicoZona", umRegisto.ServicoZona, p)
                        Next
                    End Sub)
    End Sub

    Public Sub deleteServicoZona(ServicoZona As Long)
        EmTransacao(Sub()
                        Executar("DELETE FROM Servicos_Zonas_Paises WHERE ServicoZona = @ID", "ID", ServicoZona)
                        Executar("DELETE FROM Servicos_Zonas WHERE ServicoZona = @ID", "ID", ServicoZona)
                    End Sub)
    End Sub

    Public Sub GravarServicoTipoVolumeExtra(umRegisto As ServicoTipoVolumeExtra)
        EmTransacao(Sub()
                        ' Deleting first makes the save a replace of the row with the same
                        ' Cliente, Servico and Pacote. A Cliente of Nothing is stored as '', the
                        ' general row, matching the COALESCE in the delete.
                        EliminarServicoTipoVolumeExtra(umRegisto)
                        Executar("INSERT INTO Clientes_TiposVolumesExtras (Cliente, Servico, Pacote, Valor) VALUES (COALESCE(@Cliente, ''), @Servico, @Pacote, @Valor)", umRegisto)
                    End Sub)
    End Sub

    Public Sub EliminarServicoTipoVolumeExtra(umRegisto As ServicoTipoVolumeExtra)
        Executar("DELETE FROM Clientes_TiposVolumesExtras WHERE Cliente = COALESCE(@Cliente, '') AND Servico = @Servico AND Pacote = @Pacote", umRegisto)
    End Sub

#Region "Volumetria, UPS, taxas de combustível"

    ''' <summary>
    ''' Only the client's own factor; no general fallback.
    ''' </summary>
    Private Const SqlFatorCliente As String = "SELECT Valor FROM Volumetria WHERE Servico = @Servico AND Cliente = @Cliente"

    Public Function getVolumetriaServico(codigo As String, servico As String) As List(Of clsVolumetriaServico)
        Return ListaDe(Of clsVolumetriaServico)("SELECT * FROM Volumetria WHERE Servico = @Servico AND Cliente = @Cliente", "Servico", servico, "Cliente", codigo)
    End Function

    Public Function getVolumetriaPersonalizadaCliente(codigo As String, servico As String) As Decimal
        ' A query that yields Nothing gives 0.
        Return CDec(If(Escalar(SqlFatorCliente, "Servico", servico, "Cliente", codigo), 0D))
    End Function

    ''' <summary>
    ''' Finds the waybill by external number or by its own number; LIMIT 1 keeps a single row when
    ''' both match different rows.
    ''' </summary>
    Private Const SqlCartaPorte As String = "FROM Cartas_Porte c WHERE (c.Num_Carta_Porte_Ext = @Ext OR c.CartaPorte = @CartaPorte) LIMIT 1"

    ''' <summary>The factor for a waybill's client and service: the client's own, else the general one (Cliente empty), else the service's.</summary>
    Public Function getVolumetriaServicoCliente(num_carta_porte_ext As String, cartaporte As String) As Decimal
        ' The DESC order puts the client's own row before the general '' one, because any
        ' non-empty text sorts above ''. With neither row, the service's Conversao is used, and
        ' then 0.
        Return CDec(If(Escalar("SELECT COALESCE((SELECT v.Valor FROM Volumetria v WHERE v.Servico = c.Servico AND COALESCE(v.Cliente, '') IN (c.Cliente, '') " &
                               "ORDER BY COALESCE(v.Cliente, '') DESC LIMIT 1), (SELECT s.Conversao FROM Servicos s WHERE s.Servico = c.Servico), 0) " & SqlCartaPorte,
                               "Ext", num_carta_porte_ext, "CartaPorte", cartaporte), 0D))
    End Function

    Public Function getVolumetriaPersonalizadaClienteCP(num_carta_porte_ext As String, cartaporte As String) As Decimal
        ' Only a factor set for the waybill's own client and service counts; otherwise 0.
        Return CDec(If(Escalar("SELECT COALESCE((SELECT v.Valor FROM Volumetria v WHERE v.Servico = c.Servico AND v.Cliente = c.Cliente), 0) " & SqlCartaPorte,
                               "Ext", num_carta_porte_ext, "CartaPorte", cartaporte), 0D))
    End Function

    Public Function VolumetriaContasUPS(Servico As String, Conta As String) As Decimal
        ' No account row gives 0.
        Return CDec(If(Escalar("SELECT Valor FROM UPS_Contas_Volumetria WHERE Servico = @Servico AND Conta = @Conta", "Servico", Servico, "Conta", Conta), 0D))
    End Function

    ''' <summary>The postcode when it falls in a Canary Islands range of the country, else Nothing.</summary>
    Public Function CodigoPostalIC(CodigoPostal As String, Pais As String) As Object
        ' Selecting @CodigoPostal rather than a column returns the caller's own postcode whenever
        ' some range of the country contains it.
        Return Escalar("SELECT @CodigoPostal FROM UPS_CodigosPostaisIC WHERE Pais = @Pais AND @CodigoPostal BETWEEN CodigoPostalInicial AND CodigoPostalFinal",
                       "CodigoPostal", CodigoPostal, "Pais", Pais)
    End Function

    ''' <summary>The account of the first conversion rule for the route, service and the lighter weight; the given account when none applies.</summary>
    Public Function getUPSContaConversao(PaisOrigem As String, PaisDestino As String, Servico As String, CodigoPostalOrigem As String, CodigoPostalDestino As String,
                                         TipoPacote As String, Empresa As String, PesoMenor As Decimal, PesoMaior As Decimal, PesoReal As Decimal, Conta As String) As String
        ' NULL rule columns act as wildcards through COALESCE. A missing PesoMinimo counts as 0
        ' and a missing PesoMaximo has no limit, so PesoMenor 5 matches a 0–10 rule but not a 0–5
        ' rule. rowid order picks the earliest stored match, and Conta is returned when none
        ' matches.
        Return CStr(If(Escalar("SELECT Conta FROM UPS_Contas_Conversao WHERE COALESCE(PaisOrigem, @PaisOrigem) = @PaisOrigem AND " &
                               "COALESCE(PaisDestino, @PaisDestino) = @PaisDestino AND COALESCE(Servico, @Servico) = @Servico AND " &
                               "@PesoMenor >= COALESCE(PesoMinimo, 0) AND (PesoMaximo IS NULL OR @PesoMenor < PesoMaximo) ORDER BY rowid LIMIT 1",
                               "PaisOrigem", PaisOrigem, "PaisDestino", PaisDestino, "Servico", Servico, "PesoMenor", PesoMenor), Conta))
    End Function

    Public Sub UpdateValorVolumetria(valor As Decimal, carta_porte As String, peso As Decimal)
        ' The same value is matched against both CartaPorte and ID.
        Executar("UPDATE Cartas_Porte SET FatorVolumetrico = @Valor, PesoTaxavel = @Peso WHERE CartaPorte = @CartaPorte OR ID = @CartaPorte",
                 "Valor", valor, "Peso", peso, "CartaPorte", carta_porte)
    End Sub

    Public Sub UpdateValorPesoCPPacotes(serie As String, carta_porte As String, peso As Decimal)
        Executar("UPDATE CP_Pacotes SET Peso = @Peso WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte", "Peso", peso, "Serie", serie, "Carta_Porte", carta_porte)
    End Sub

    Private Const SqlTaxaGeral As String = "(SELECT t.Taxa FROM TaxasCombustivel t WHERE t.Servico = s.Servico AND t.Data <= @Agora ORDER BY t.Data DESC LIMIT 1)"

    Public Function getTaxaCombustivelServico(servico As String) As List(Of clsTaxaCombustivelServico)
        ' An empty or Nothing service lists every service; a service without any rate gets 0.
        Return ListaDe(Of clsTaxaCombustivelServico)("SELECT s.Servico, COALESCE(" & SqlTaxaGeral & ", 0) AS Valor FROM Servicos s " &
                                                     "WHERE @Servico IS NULL OR @Servico = '' OR s.Servico = @Servico ORDER BY s.Servico", "Servico", servico, "Agora", Now)
    End Function

    ''' <summary>The client's rate per service: its own where its table sets one, else the general rate less its fuel discount (%).</summary>
    Public Function getTaxaCombustivelServicoCliente(codigo As String, servico As String) As List(Of clsTaxaCombustivelServico)
        ' The client's TaxaCombustivel from its link wins when not null. Otherwise the general
        ' rate is reduced by the user's fuel discount, so 12 with a discount of 25 gives 9. A
        ' missing discount counts as 0.
        Return ListaDe(Of clsTaxaCombustivelServico)("SELECT s.Servico, COALESCE(c.TaxaCombustivel, COALESCE(" & SqlTaxaGeral & ", 0) * " &
            "(100 - COALESCE((SELECT u.Desconto_Taxa_Combustivel FROM Utilizadores u WHERE u.Username = @Cliente), 0)) / 100.0) AS Valor " &
            "FROM Servicos s LEFT JOIN Clientes_Servicos c ON c.Servico = s.Servico AND c.Cliente = @Cliente " &
            "WHERE @Servico IS NULL OR @Servico = '' OR s.Servico = @Servico ORDER BY s.Servico", "Cliente", codigo, "Servico", servico, "Agora", Now)
    End Function

#End Region

End Class
