''' <summary>
''' Price tables of a client (Clientes_Servicos header, prices in Zonas_Precos / Zona_Preco_KG, Clientes_CustosAdicionais,
''' Clientes_TiposVolumesExtras) or of an entity (the Entidades_* tables, Cliente = the entity's code), and the pricing of a shipment.
''' </summary>
Partial Public Class dalServicos

    ''' <summary>
    ''' Maps a part name to its table for a client (entidade False) or an entity (True). "Precos"
    ''' and "KG" have fixed names, and any other part gets the prefix, so ("Servicos", False) gives
    ''' "Clientes_Servicos" and ("CustosAdicionais", True) gives "Entidades_CustosAdicionais".
    ''' </summary>
    Private Shared Function NomeTabela(entidade As Boolean, parte As String) As String
        Select Case parte
            Case "Precos" : Return If(entidade, "Entidades_Precos", "Zonas_Precos")
            Case "KG" : Return If(entidade, "Entidades_Precos_KG", "Zona_Preco_KG")
            Case Else : Return If(entidade, "Entidades_", "Clientes_") & parte
        End Select
    End Function

    ''' <summary>
    ''' Returns only the service headers of the code whose Ativo matches, without their price lists.
    ''' The LEFT JOIN keeps a header even when its service is missing from Servicos, with Descricao
    ''' then null.
    ''' </summary>
    Friend Shared Function Tabelas(Of R As {ClienteServicoPrecos, New})(entidade As Boolean, Codigo As String, Ativo As Boolean) As List(Of R)
        Return ListaDe(Of R)("SELECT c.*, s.Descricao FROM " & NomeTabela(entidade, "Servicos") & " c LEFT JOIN Servicos s ON s.Servico = c.Servico " &
                             "WHERE c.Cliente = @Codigo AND c.Ativo = @Ativo ORDER BY c.Servico", "Codigo", Codigo, "Ativo", Ativo)
    End Function

    ''' <summary>
    ''' Loads one header and then its four detail lists. When the code has no header for the service
    ''' it returns Nothing and reads no detail table at all.
    ''' </summary>
    Friend Shared Function TabelaServico(Of R As {ClienteServicoPrecos, New})(entidade As Boolean, Servico As String, Codigo As String) As R
        Dim umaTabela = FichaDe(Of R)("SELECT c.*, s.Descricao FROM " & NomeTabela(entidade, "Servicos") & " c LEFT JOIN Servicos s ON s.Servico = c.Servico " &
                                      "WHERE c.Cliente = @Codigo AND c.Servico = @Servico", "Codigo", Codigo, "Servico", Servico)
        If umaTabela Is Nothing Then Return Nothing
        ' One name/value array serves all four detail queries, so they always read the same
        ' Cliente and Servico.
        Dim chave = {"Codigo", Codigo, "Servico", Servico}
        ' Ordering by Zona, Pacote and Peso gives each zone and package its weight steps in rising
        ' weight.
        umaTabela.Pesos = ListaDe(Of ServicoPrecoPeso)("SELECT Zona, Pacote, Peso, Preco FROM " & NomeTabela(entidade, "Precos") &
                                                       " WHERE Cliente = @Codigo AND Servico = @Servico ORDER BY Zona, Pacote, Peso", chave)
        ' The per-kilo table has no Peso column, so it holds one price per zone and package.
        umaTabela.PesosAdicionais = ListaDe(Of ServicoPrecoPeso)("SELECT Zona, Pacote, Preco FROM " & NomeTabela(entidade, "KG") &
                                                                 " WHERE Cliente = @Codigo AND Servico = @Servico ORDER BY Zona, Pacote", chave)
        ' The join only adds the cost's description; a cost code missing from CustosAdicionais
        ' still comes back, with no description.
        umaTabela.CustosAdicionais = ListaDe(Of clsCustosAdicionais)("SELECT c.CustoAdicional, a.Descricao, c.Valor, c.ValorKg FROM " & NomeTabela(entidade, "CustosAdicionais") &
            " c LEFT JOIN CustosAdicionais a ON a.CustoAdicional = c.CustoAdicional WHERE c.Cliente = @Codigo AND c.Servico = @Servico ORDER BY c.CustoAdicional", chave)
        umaTabela.TiposVolumesExtras = ListaDe(Of ServicoTipoVolumeExtra)("SELECT * FROM " & NomeTabela(entidade, "TiposVolumesExtras") &
                                                                          " WHERE Cliente = @Codigo AND Servico = @Servico ORDER BY Pacote", chave)
        Return umaTabela
    End Function

    ''' <summary>
    ''' Writes one audit row stamped with the local time Now. Cliente or Servico may be Nothing, as
    ''' the all-client and all-service callers pass.
    ''' </summary>
    Private Shared Sub Historico(Cliente As String, Servico As String, Operacao As String, Operador As String)
        Executar("INSERT INTO Tabelas_Historico (Cliente, Servico, Operacao, Operador, Data) VALUES (@Cliente, @Servico, @Operacao, @Operador, @Data)",
                 "Cliente", Cliente, "Servico", Servico, "Operacao", Operacao, "Operador", Operador, "Data", Now)
    End Sub

    ''' <summary>Removes the price table of one service (or, with Servico Nothing, of every service) of a client or entity.</summary>
    Friend Shared Sub EliminarTabela(entidade As Boolean, Codigo As String, Servico As String, Operador As String)
        ' Detail parts are deleted before the Servicos header, and the history row is written in
        ' the same EmTransacao block. With Servico Nothing, the "@Servico IS NULL" branch matches
        ' every service of the code.
        EmTransacao(Sub()
                        For Each parte In {"Precos", "KG", "CustosAdicionais", "TiposVolumesExtras", "Servicos"}
                            Executar("DELETE FROM " & NomeTabela(entidade, parte) & " WHERE Cliente = @Codigo AND (@Servico IS NULL OR Servico = @Servico)",
                                     "Codigo", Codigo, "Servico", Servico)
                        Next
                        Historico(Codigo, Servico, "Eliminar", Operador)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Saves by replacing: every part of this client and service is deleted and then rebuilt from
    ''' umRegisto. A list left Nothing is therefore saved as empty, and its old rows are gone.
    ''' </summary>
    Private Shared Sub GravarTabela(entidade As Boolean, umRegisto As ClienteServicoPrecos, Operador As String)
        EmTransacao(Sub()
                        For Each parte In {"Precos", "KG", "CustosAdicionais", "TiposVolumesExtras", "Servicos"}
                            ' The delete takes @Cliente and @Servico from umRegisto, so those two
                            ' properties must already hold the table's key.
                            Executar("DELETE FROM " & NomeTabela(entidade, parte) & " WHERE Cliente = @Cliente AND Servico = @Servico", umRegisto)
                        Next
                        ' Data is stamped with Now and Operador with the caller's value; the other
                        ' header columns come from umRegisto.
                        Executar("INSERT INTO " & NomeTabela(entidade, "Servicos") & " (Cliente, Servico, Ativo, Desconto, TaxaCombustivel, Data, Operador) " &
                                 "VALUES (@Cliente, @Servico, @Ativo, @Desconto, @TaxaCombustivel, @Data, @Operador)", "Data", Now, "Operador", Operador, umRegisto)
                        ' Each detail row takes its own columns from p, and Cliente and Servico
                        ' from umRegisto.
                        For Each p In If(umRegisto.Pesos, New List(Of ServicoPrecoPeso))
                            Executar("INSERT INTO " & NomeTabela(entidade, "Precos") & " (Cliente, Servico, Zona, Pacote, Peso, Preco) VALUES (@Cliente, @Servico, @Zona, @Pacote, @Peso, @Preco)", p, umRegisto)
                        Next
                        For Each p In If(umRegisto.PesosAdicionais, New List(Of ServicoPrecoPeso))
                            Executar("INSERT INTO " & NomeTabela(entidade, "KG") & " (Cliente, Servico, Zona, Pacote, Preco) VALUES (@Cliente, @Servico, @Zona, @Pacote, @Preco)", p, umRegisto)
                        Next
                        For Each c In If(umRegisto.CustosAdicionais, New List(Of clsCustosAdicionais))
                            Executar("INSERT INTO " & NomeTabela(entidade, "CustosAdicionais") & " (Cliente, Servico, CustoAdicional, Valor, ValorKg) VALUES (@Cliente, @Servico, @CustoAdicional, @Valor, @ValorKg)", c, umRegisto)
                        Next
                        For Each v In If(umRegisto.TiposVolumesExtras, New List(Of ServicoTipoVolumeExtra))
                            ' Here Cliente and Servico are passed as named pairs, ahead of v,
                            ' rather than taken from v.
                            Executar("INSERT INTO " & NomeTabela(entidade, "TiposVolumesExtras") & " (Cliente, Servico, Pacote, Valor) VALUES (@Cliente, @Servico, @Pacote, @Valor)",
                                     "Cliente", umRegisto.Cliente, "Servico", umRegisto.Servico, v)
                        Next
                        ' Historico records "Gravar" only after all inserts of the block.
                        Historico(umRegisto.Cliente, umRegisto.Servico, "Gravar", Operador)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Reads the client tables only (entidade False).
    ''' </summary>
    Public Function getServicoPesosECustosAdicionais(Servico As String, Cliente As String) As ClienteServicoPrecos
        Return TabelaServico(Of ClienteServicoPrecos)(False, Servico, Cliente)
    End Function

    Public Sub gravarServicoClientePesosECustosAdicionaisPrecos(umRegisto As ClienteServicoPrecos, Operador As String)
        GravarTabela(False, umRegisto, Operador)
    End Sub

    ''' <summary>
    ''' Same replace-all save as for clients, aimed at the Entidades_ tables, with Cliente holding
    ''' the entity's code.
    ''' </summary>
    Public Sub gravarServicoEntidadePesosECustosAdicionaisPrecos(umRegisto As EntidadeServicoPrecos, Operador As String)
        GravarTabela(True, umRegisto, Operador)
    End Sub

    ''' <summary>
    ''' Changes Valor and ValorKg on every client's existing row for this service and cost. Entity
    ''' tables are not touched, and clients without the row get none.
    ''' </summary>
    Public Sub AlterarCustoAdicionalValorTodosClientes(Servico As String, CustoAdicional As String, Valor As Decimal, Operador As String, ValorKg As Decimal)
        EmTransacao(Sub()
                        Executar("UPDATE Clientes_CustosAdicionais SET Valor = @Valor, ValorKg = @ValorKg WHERE Servico = @Servico AND CustoAdicional = @CustoAdicional",
                                 "Valor", Valor, "ValorKg", ValorKg, "Servico", Servico, "CustoAdicional", CustoAdicional)
                        ' Cliente Nothing in the history marks a change made for all clients; the
                        ' cost code goes into Operacao.
                        Historico(Nothing, Servico, "CustoAdicional " & CustoAdicional, Operador)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Copies the chosen parts of the origin client's tables to the destination (replacing the destination's parts when EliminarTabelas).
    ''' Prices of zones of type "Importacao" change by PercentagemImportacao, the others by PercentagemExportacao.
    ''' </summary>
    Public Sub CopiarTabelas(ClienteOrigem As String, ClienteDestino As String, Servicos As List(Of String), EliminarTabelas As Boolean, PercentagemImportacao As Decimal,
                             PercentagemExportacao As Decimal, TiposVolumesExtras As Boolean, CustosAdicionais As Boolean, Pesos As Boolean, PesosAdicionais As Boolean,
                             Desconto As Boolean, Operador As String)
        ' Shared parameters for every statement of the copy; the header statement adds Desconto,
        ' Data and Operador to them.
        Dim args = {"Origem", ClienteOrigem, "Destino", ClienteDestino, "Servicos", Servicos, "PImp", PercentagemImportacao, "PExp", PercentagemExportacao}
        ' Multiplier for a copied price, picked by the origin row's zone. With PImp 10, an import
        ' zone's 20.00 becomes 22.00; with PExp -5, any other zone (including a zone missing from
        ' Zonas) gives 19.00.
        Const fator As String = "(1 + (CASE WHEN (SELECT z.TipoZona FROM Zonas z WHERE z.Zona = o.Zona) = 'Importacao' THEN @PImp ELSE @PExp END) / 100.0)"
        ' Maps a table name to its select list, only for the chosen parts. All keys are client
        ' tables, so entities are never copied here.
        Dim partes As New Dictionary(Of String, String)
        If Pesos Then partes.Add("Zonas_Precos", "Zona, Pacote, Peso, Preco * " & fator)
        If PesosAdicionais Then partes.Add("Zona_Preco_KG", "Zona, Pacote, Preco * " & fator)
        If CustosAdicionais Then partes.Add("Clientes_CustosAdicionais", "CustoAdicional, Valor, ValorKg")
        If TiposVolumesExtras Then partes.Add("Clientes_TiposVolumesExtras", "Pacote, Valor")
        EmTransacao(Sub()
                        ' Upserts the destination headers. A new header copies Ativo and
                        ' TaxaCombustivel, and takes the origin's Desconto only when Desconto is
                        ' set (else NULL). An existing header keeps its Ativo and TaxaCombustivel,
                        ' keeps its Desconto unless the flag is set, and gets new Data and
                        ' Operador.
                        Executar("INSERT INTO Clientes_Servicos (Cliente, Servico, Ativo, Desconto, TaxaCombustivel, Data, Operador) SELECT @Destino, o.Servico, o.Ativo, " &
                                 "CASE WHEN @Desconto = 1 THEN o.Desconto END, o.TaxaCombustivel, @Data, @Operador FROM Clientes_Servicos o WHERE o.Cliente = @Origem " &
                                 "AND o.Servico IN (@Servicos) ON CONFLICT (Cliente, Servico) DO UPDATE SET Desconto = CASE WHEN @Desconto = 1 THEN excluded.Desconto " &
                                 "ELSE Desconto END, Data = excluded.Data, Operador = excluded.Operador", args.Concat({"Desconto", Desconto, "Data", Now, "Operador", Operador}).ToArray())
                        For Each p In partes
                            ' Target columns are the first word of each select item, so "Preco *
                            ' (1 + ...)" gives "Preco"; this holds because the fator text contains
                            ' no comma.
                            Dim colunas = p.Value.Split(","c).Select(Function(c) c.Trim().Split(" "c)(0)).ToList()
                            ' With EliminarTabelas, the destination rows of the chosen services go
                            ' first. Without it, rows the origin lacks stay, and only rows
                            ' clashing on a unique key are replaced.
                            If EliminarTabelas Then Executar("DELETE FROM " & p.Key & " WHERE Cliente = @Destino AND Servico IN (@Servicos)", args)
                            ' Each select item is prefixed with "o.", giving for example "o.Preco
                            ' * (1 + ...)", which reads the origin row whose Zona the fator looks
                            ' up.
                            Executar("INSERT OR REPLACE INTO " & p.Key & " (Cliente, Servico, " & String.Join(", ", colunas) & ") SELECT @Destino, o.Servico, " &
                                     String.Join(", ", p.Value.Split(","c).Select(Function(c) "o." & c.Trim())) & " FROM " & p.Key & " o WHERE o.Cliente = @Origem AND o.Servico IN (@Servicos)", args)
                        Next
                        ' The service list is stored comma-joined in the Servico column of the
                        ' history.
                        Historico(ClienteDestino, String.Join(",", Servicos), "Copiar de " & ClienteOrigem, Operador)
                    End Sub)
    End Sub

    ''' <summary>The rows of the client's price table (its own prices, else the general ones, less its discount) for the services, of package type Tipo (all when empty).</summary>
    Public Function getEmpresaClienteTabelaPrecos(Cliente As String, Servicos As List(Of String), Tipo As String) As DataTable
        ' For each service, the client's own Zonas_Precos rows are used when it has any, else the
        ' general rows with Cliente ''. Either way its Clientes_Servicos discount applies, so
        ' 50.00 with Desconto 10 gives 45.00, and no header means no discount. Tipo Nothing or ''
        ' keeps every package.
        Return Tabela("SELECT p.Servico, s.Descricao, p.Zona, p.Pacote, p.Peso, ROUND(p.Preco * (100 - COALESCE(c.Desconto, 0)) / 100.0, 2) AS Preco " &
                      "FROM Zonas_Precos p JOIN Servicos s ON s.Servico = p.Servico LEFT JOIN Clientes_Servicos c ON c.Cliente = @Cliente AND c.Servico = p.Servico " &
                      "WHERE p.Servico IN (@Servicos) AND (COALESCE(@Tipo, '') = '' OR p.Pacote = @Tipo) AND p.Cliente = CASE WHEN EXISTS (SELECT 1 FROM Zonas_Precos x " &
                      "WHERE x.Servico = p.Servico AND x.Cliente = @Cliente) THEN @Cliente ELSE '' END ORDER BY p.Servico, p.Zona, p.Pacote, p.Peso",
                      "Cliente", Cliente, "Servicos", Servicos, "Tipo", Tipo)
    End Function

End Class
