''' <summary>
''' Reads and writes entities and their child rows in SQLite tables, through the one instance
''' GetInstance returns. Gravar upserts the Entidades row, rewrites its external accounts and
''' collection days and saves only the first address, while Completa reloads those children plus
''' every address and attachment for both Ficha overloads. The address with the lowest rowid counts
''' as primary both in Completa and in the list SQL, so the two views agree. Sign-ups are recorded
''' by InserirRegisto and become prospects in ConverterRegisto; conversion requests end in
''' ConverterCliente, which creates the client account and copies the entity's services and price
''' tables.
''' </summary>
Public Class Entidades
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Entidades

    Public Shared Function GetInstance() As Entidades
        Return Instancia
    End Function

    Private Shared ReadOnly Colunas As String() = {"Codigo", "Tipo", "Nome", "NIF", "Particular", "Filial", "AreaNegocio", "Situacao", "MetodoEntrada",
        "Comercial", "Cliente", "Ativo", "VIP", "EnvioFaturaAutomaticaEmails", "Notas", "Operador", "DataCriacao"}

    ''' <summary>
    ''' Column list for GravarMorada, reused as its parameter list by putting @ before each name.
    ''' </summary>
    Private Const ColunasMorada As String = "ID, Entidade, Tipo, Descricao, Nome, Contacto, Telefone, Email, Morada1, Morada2, CodigoPostal, Cidade, Pais"

    Public Sub Gravar(umaEntidade As Entidade)
        ' A new entity gets its Guid before any statement runs, so the child rows below can
        ' reference it.
        If umaEntidade.ID = Guid.Empty Then umaEntidade.ID = Guid.NewGuid()
        ' DataCriacao is stamped only when it is unset, so an existing value is written back
        ' unchanged by the update below.
        If umaEntidade.DataCriacao Is Nothing Then umaEntidade.DataCriacao = Now
        EmTransacao(Sub()
                        ' Upsert on ID: it builds INSERT INTO Entidades (ID, Codigo, Tipo, ...)
                        ' VALUES (@ID, @Codigo, @Tipo, ...) ON CONFLICT (ID) DO UPDATE SET Codigo
                        ' = excluded.Codigo, Tipo = excluded.Tipo, ...; all 17 columns take the
                        ' values being saved, and ID never changes.
                        Executar("INSERT INTO Entidades (ID, " & String.Join(", ", Colunas) & ") VALUES (@ID, @" & String.Join(", @", Colunas) & ") " &
                                 "ON CONFLICT (ID) DO UPDATE SET " & String.Join(", ", Colunas.Select(Function(c) c & " = excluded." & c)), umaEntidade)
                        ' Delete-then-insert replaces the external-accounts row; when
                        ' ContasExternas is Nothing, the old row is just removed.
                        Executar("DELETE FROM Entidades_ContasExternas WHERE Entidade = @ID", umaEntidade)
                        If umaEntidade.ContasExternas IsNot Nothing Then
                            Executar("INSERT INTO Entidades_ContasExternas (Entidade, UPSUser, UPSPass, EnvialiaCodigoCliente, UPSPagamentoPortes, UPSPagamentoPortesConta, " &
                                     "UPSPagamentoDespesasAlfandegarias, UPSPagamentoDespesasAlfandegariasConta) VALUES (@ID, @UPSUser, @UPSPass, @EnvialiaCodigoCliente, " &
                                     "@UPSPagamentoPortes, @UPSPagamentoPortesConta, @UPSPagamentoDespesasAlfandegarias, @UPSPagamentoDespesasAlfandegariasConta)",
                                     "ID", umaEntidade.ID, umaEntidade.ContasExternas)
                        End If
                        ' Collection days are rewritten the same way; a Nothing DiasRecolha is
                        ' read as an empty list, so it clears all stored days.
                        Executar("DELETE FROM Entidades_DiasRecolha WHERE Entidade = @ID", umaEntidade)
                        For Each d In If(umaEntidade.DiasRecolha, New List(Of DiaRecolha))
                            Executar("INSERT INTO Entidades_DiasRecolha (Entidade, Dia, DataInicial, DataFinal, DataInicial2, DataFinal2) " &
                                     "VALUES (@ID, @Dia, @DataInicial, @DataFinal, @DataInicial2, @DataFinal2)", "ID", umaEntidade.ID, d)
                        Next
                        ' Only the single Morada is saved, after it is pointed at this entity's
                        ' ID. The other addresses in Moradas are neither written nor deleted, and
                        ' a Nothing Morada leaves the stored addresses as they are.
                        If umaEntidade.Morada IsNot Nothing Then
                            umaEntidade.Morada.Entidade = umaEntidade.ID
                            GravarMorada(umaEntidade.Morada)
                        End If
                    End Sub)
    End Sub

    ''' <summary>
    ''' Soft delete: the row and its children stay, so Ficha and ListaAtuaisEAntigos still return
    ''' the entity, while Lista and the queries filtering on Ativo = 1 drop it.
    ''' </summary>
    Public Sub Eliminar(Entidade As Guid, Operador As String)
        Executar("UPDATE Entidades SET Ativo = 0, Operador = @Operador WHERE ID = @ID", "ID", Entidade, "Operador", Operador)
    End Sub

    ''' <summary>
    ''' Fills the child collections with one query each; a Nothing input, as when Ficha finds no
    ''' row, is passed straight back.
    ''' </summary>
    Private Shared Function Completa(umaEntidade As Entidade) As Entidade
        If umaEntidade Is Nothing Then Return Nothing
        umaEntidade.ContasExternas = FichaDe(Of EntidadeContasExternas)("SELECT * FROM Entidades_ContasExternas WHERE Entidade = @ID", umaEntidade)
        umaEntidade.DiasRecolha = ListaDe(Of DiaRecolha)("SELECT * FROM Entidades_DiasRecolha WHERE Entidade = @ID ORDER BY Dia", umaEntidade)
        ' Addresses come in rowid order, so the Morada set below is the same row that SqlLista
        ' joins on MIN(rowid); an entity with no address gets an empty list and a Nothing Morada.
        umaEntidade.Moradas = Moradas("Entidade = @ID ORDER BY rowid", umaEntidade)
        umaEntidade.Morada = umaEntidade.Moradas.FirstOrDefault()
        umaEntidade.Anexos = ListaDe(Of EntidadeAnexo)("SELECT * FROM Entidades_Anexos WHERE Entidade = @ID ORDER BY Data, rowid", umaEntidade)
        Return umaEntidade
    End Function

    Public Function Ficha(Entidade As Guid) As Entidade
        Return Completa(FichaDe(Of Entidade)("SELECT * FROM Entidades WHERE ID = @ID", "ID", Entidade))
    End Function

    Public Function Ficha(Codigo As String) As Entidade
        Return Completa(FichaDe(Of Entidade)("SELECT * FROM Entidades WHERE Codigo = @Codigo", "Codigo", Codigo))
    End Function

    Public Function Lista(Tipo As TiposEntidade?) As List(Of Entidade)
        Return ListaDe(Of Entidade)("SELECT * FROM Entidades WHERE Ativo = 1 AND (@Tipo IS NULL OR Tipo = @Tipo) ORDER BY Nome", "Tipo", Tipo)
    End Function

    ''' <summary>
    ''' Same filter as Lista but without Ativo = 1, so soft-deleted entities are included.
    ''' </summary>
    Public Function ListaAtuaisEAntigos(Tipo As TiposEntidade?) As List(Of Entidade)
        Return ListaDe(Of Entidade)("SELECT * FROM Entidades WHERE @Tipo IS NULL OR Tipo = @Tipo ORDER BY Nome", "Tipo", Tipo)
    End Function

    ''' <summary>
    ''' The LEFT JOIN picks each entity's lowest-rowid address and keeps entities that have none,
    ''' whose Localidade, Telefone and Email come back null. The text ends in a space because
    ''' callers append their WHERE clause directly.
    ''' </summary>
    Private Const SqlLista As String = "SELECT e.ID, e.Codigo, e.Nome, e.Tipo, e.Situacao, e.AreaNegocio, e.Ativo, m.Cidade AS Localidade, m.Telefone, m.Email " &
        "FROM Entidades e LEFT JOIN Entidades_Moradas m ON m.rowid = (SELECT MIN(rowid) FROM Entidades_Moradas x WHERE x.Entidade = e.ID) "

    Public Function ListaExtra(Tipo As TiposEntidade?) As List(Of EntidadeLista)
        Return ListaDe(Of EntidadeLista)(SqlLista & "WHERE e.Ativo = 1 AND (@Tipo IS NULL OR e.Tipo = @Tipo) ORDER BY e.Nome", "Tipo", Tipo)
    End Function

    ''' <summary>The active entities that are clients.</summary>
    Public Function ListaEntidadesApoioCliente() As List(Of EntidadeLista)
        ' Same result as ListaExtra(TiposEntidade.Cliente).
        Return ListaDe(Of EntidadeLista)(SqlLista & "WHERE e.Ativo = 1 AND e.Tipo = @Tipo ORDER BY e.Nome", "Tipo", TiposEntidade.Cliente)
    End Function

    Private Shared Function Distintos(Coluna As String) As List(Of String)
        ' Coluna is spliced into the SQL text, and the two callers in this class pass fixed column
        ' names. COALESCE drops null and empty values, DISTINCT removes repeats, and ORDER BY 1
        ' sorts on the only column.
        Return Textos("SELECT DISTINCT " & Coluna & " FROM Entidades WHERE COALESCE(" & Coluna & ", '') <> '' ORDER BY 1")
    End Function

    ''' <summary>The business areas given to entities.</summary>
    Public Function AreasNegocio() As List(Of String)
        Return Distintos("AreaNegocio")
    End Function

    ''' <summary>The situations given to entities.</summary>
    Public Function getListaSituacoes() As List(Of String)
        Return Distintos("Situacao")
    End Function

    Public Function getMetodosEntrada() As List(Of MetodoEntrada)
        Return ListaDe(Of MetodoEntrada)("SELECT * FROM MetodosEntrada ORDER BY Descricao")
    End Function

    Private Shared Function Moradas(Filtro As String, ParamArray args As Object()) As List(Of EntidadeMorada)
        Dim lista As New List(Of EntidadeMorada)
        ' Filtro is appended after WHERE, and args carry its parameters.
        For Each linha As DataRow In Tabela("SELECT * FROM Entidades_Moradas WHERE " & Filtro, args).Rows
            Dim m = Mapear(Of EntidadeMorada)(linha)
            ' The same row is mapped a second time onto a clsMorada, so the address fields are
            ' reached through the EntidadeMorada's Morada.
            m.Morada = Mapear(Of clsMorada)(linha)
            lista.Add(m)
        Next
        Return lista
    End Function

    Public Function getMorada(umaMorada As EntidadeMorada) As EntidadeMorada
        ' Rereads the address by its ID; returns Nothing when no row matches.
        Return Moradas("ID = @ID", umaMorada).FirstOrDefault()
    End Function

    Public Sub GravarMorada(umaMorada As EntidadeMorada)
        ' A new address gets its Guid before the write, so the caller's object keeps the ID that
        ' was stored.
        If umaMorada.ID = Guid.Empty Then umaMorada.ID = Guid.NewGuid()
        ' The value list is ColunasMorada with @ added, giving (@ID, @Entidade, @Tipo, ... @Pais),
        ' and INSERT OR REPLACE swaps out any row with a conflicting key. Parameters come from the
        ' explicit ID, the EntidadeMorada and its clsMorada, and a new clsMorada is used when
        ' Morada is Nothing.
        Executar("INSERT OR REPLACE INTO Entidades_Moradas (" & ColunasMorada & ") VALUES (@" & ColunasMorada.Replace(", ", ", @") & ")",
                 "ID", umaMorada.ID, umaMorada, If(umaMorada.Morada, New clsMorada))
    End Sub

    Public Sub EliminarMorada(umaMorada As EntidadeMorada)
        ' Hard delete; if this was the lowest-rowid address, the next one becomes the primary
        ' address in Completa and in the list SQL.
        Executar("DELETE FROM Entidades_Moradas WHERE ID = @ID", umaMorada)
    End Sub

    Public Sub InserirAnexo(umAnexo As EntidadeAnexo)
        ' ID and Data are always overwritten, so every call inserts a new row; only the Nome and
        ' Caminho reference is stored here.
        umAnexo.ID = Guid.NewGuid()
        umAnexo.Data = Now
        Executar("INSERT INTO Entidades_Anexos (ID, Entidade, Nome, Caminho, Data) VALUES (@ID, @Entidade, @Nome, @Caminho, @Data)", umAnexo)
    End Sub

    Public Sub EliminarAnexo(umAnexo As EntidadeAnexo)
        Executar("DELETE FROM Entidades_Anexos WHERE ID = @ID", umAnexo)
    End Sub

    ''' <summary>
    ''' This method and the two below delegate to dalServicos, passing True first along with the
    ''' entity's Codigo.
    ''' </summary>
    Public Function getTabelas(Codigo As String) As List(Of EntidadeServicoPrecos)
        Return dalServicos.Tabelas(Of EntidadeServicoPrecos)(True, Codigo, True)
    End Function

    Public Function getServicoPesosECustosAdicionaisEntidade(Servico As String, Codigo As String) As EntidadeServicoPrecos
        Return dalServicos.TabelaServico(Of EntidadeServicoPrecos)(True, Servico, Codigo)
    End Function

    Public Sub EliminarTabelasEntidade(Codigo As String, Servico As String, Operador As String)
        dalServicos.EliminarTabela(True, Codigo, Servico, Operador)
    End Sub

    Public Sub PedidoConversaoCliente(Entidade As Guid, Operador As String)
        ' Each call adds another request row stamped with Now; no check for an existing open
        ' request is made here.
        Executar("INSERT INTO Entidades_PedidosConversao (Entidade, Operador, Data) VALUES (@Entidade, @Operador, @Data)", "Entidade", Entidade, "Operador", Operador, "Data", Now)
    End Sub

    Public Function ExistePedidoConversaoCliente() As Boolean
        ' True when at least one unconverted request exists for any entity, judged by whether the
        ' SELECT 1 result is Nothing.
        Return Escalar("SELECT 1 FROM Entidades_PedidosConversao WHERE Convertido = 0") IsNot Nothing
    End Function

    Public Function ListaPedidoConversaoCliente() As DataTable
        ' Lists open requests oldest first, joined to their entity's code, name and NIF; an entity
        ' with several open requests appears once per request.
        Return Tabela("SELECT p.Entidade, e.Codigo, e.Nome, e.NIF, p.Operador, p.Data FROM Entidades_PedidosConversao p JOIN Entidades e ON e.ID = p.Entidade " &
                      "WHERE p.Convertido = 0 ORDER BY p.Data")
    End Function

    ''' <summary>
    ''' Makes the entity a client: its type becomes Cliente, a client account CodigoCliente is created from its data and first address,
    ''' its price tables are copied to the client's, and its conversion requests are closed.
    ''' </summary>
    Public Sub ConverterCliente(Entidade As Guid, CodigoCliente As String, Operador As String)
        ' The entity is read before the transaction, so a missing ID stops here with an exception
        ' and nothing is written.
        Dim umaEntidade = Ficha(Entidade)
        If umaEntidade Is Nothing Then Throw New Exception("A entidade não foi encontrada.")
        ' Contact and address fields come from the lowest-rowid address; when the entity has none,
        ' a new clsMorada leaves them unset.
        Dim m = If(umaEntidade.Morada?.Morada, New clsMorada)
        ' c may be Nothing; the ?. accesses then give Nothing, and the two payment codes fall back
        ' to 0.
        Dim c = umaEntidade.ContasExternas
        ' One name-value array feeds every statement: @Codigo is the entity's own code, used to
        ' find the source rows, and @Cliente is the new client code written into the copies.
        Dim args = {"ID", Entidade, "Codigo", umaEntidade.Codigo, "Cliente", CodigoCliente, "Operador", Operador, "Data", Now, "Tipo", TiposEntidade.Cliente}
        EmTransacao(Sub()
                        ' The new account uses CodigoCliente as Username and the Cargo "Cliente",
                        ' and links back to the entity through Entidade.
                        dalUtilizadores.GetInstance().Inserir(New clsUtilizadores With {
            .Username = CodigoCliente, .Nome = umaEntidade.Nome, .NIF = umaEntidade.NIF, .Particular = umaEntidade.Particular, .Filial = umaEntidade.Filial,
            .Cargo = "Cliente", .Entidade = umaEntidade.ID, .Contacto = m.Contacto, .Telefone = m.Telefone, .Email = m.Email, .Morada = m.Morada1,
            .Codigo_Postal = m.CodigoPostal, .Localidade = m.Cidade, .Pais = m.Pais, .DiasRecolha = umaEntidade.DiasRecolha, .UPS_User = c?.UPSUser,
            .UPS_Pass = c?.UPSPass, .CodigoClienteEnvialia = c?.EnvialiaCodigoCliente, .PagamentoPortes = If(c?.UPSPagamentoPortes, 0S),
            .ContaTerceiros = c?.UPSPagamentoPortesConta, .PagamentoDespesasAlfandegarias = If(c?.UPSPagamentoDespesasAlfandegarias, 0S),
            .PagamentoDespesasAlfandegariasConta = c?.UPSPagamentoDespesasAlfandegariasConta})
                        Executar("UPDATE Entidades SET Tipo = @Tipo, Cliente = @Cliente, Operador = @Operador WHERE ID = @ID", args)
                        ' Services are copied from Entidades_Servicos under the entity code to
                        ' Clientes_Servicos under the client code, stamped with @Data and
                        ' @Operador.
                        Executar("INSERT INTO Clientes_Servicos (Cliente, Servico, Ativo, Desconto, TaxaCombustivel, Data, Operador) " &
                                 "SELECT @Cliente, Servico, Ativo, Desconto, TaxaCombustivel, @Data, @Operador FROM Entidades_Servicos WHERE Cliente = @Codigo", args)
                        ' Each string has the form target|source|columns. Split on |, the first
                        ' one becomes INSERT INTO Zonas_Precos (Cliente, Servico, Zona, Pacote,
                        ' Peso, Preco) SELECT @Cliente, Servico, Zona, Pacote, Peso, Preco FROM
                        ' Entidades_Precos WHERE Cliente = @Codigo.
                        For Each p In {"Zonas_Precos|Entidades_Precos|Zona, Pacote, Peso, Preco", "Zona_Preco_KG|Entidades_Precos_KG|Zona, Pacote, Preco",
                                       "Clientes_CustosAdicionais|Entidades_CustosAdicionais|CustoAdicional, Valor, ValorKg",
                                       "Clientes_TiposVolumesExtras|Entidades_TiposVolumesExtras|Pacote, Valor"}.Select(Function(x) x.Split("|"c))
                            Executar("INSERT INTO " & p(0) & " (Cliente, Servico, " & p(2) & ") SELECT @Cliente, Servico, " & p(2) & " FROM " & p(1) & " WHERE Cliente = @Codigo", args)
                        Next
                        ' Closes every request of this entity, not just the oldest.
                        Executar("UPDATE Entidades_PedidosConversao SET Convertido = 1 WHERE Entidade = @ID", args)
                    End Sub)
    End Sub

    ''' <summary>Makes the web sign-up ID a prospect entity with the code CodigoEntidade in the branch Filial, with the sign-up's address.</summary>
    Public Sub ConverterRegisto(ID As Guid, CodigoEntidade As String, Filial As String)
        ' ID is sent as text, matching the String ID of clsRegisto_Clientes; fresh Guids for the
        ' entity and its address let both inserts below share them.
        Dim args = {"ID", ID.ToString(), "Entidade", Guid.NewGuid(), "Morada", Guid.NewGuid(), "Codigo", CodigoEntidade, "Filial", Filial,
                    "Tipo", TiposEntidade.Prospecto, "Data", Now}
        EmTransacao(Sub()
                        ' A count of 0 means no sign-up has this ID, which stops the work before
                        ' the address insert; a sign-up already marked Convertido is still matched
                        ' by these SELECTs.
                        If Executar("INSERT INTO Entidades (ID, Codigo, Tipo, Nome, NIF, Particular, Filial, Ativo, DataCriacao) SELECT @Entidade, @Codigo, @Tipo, " &
                                    "Nome, NIF, Particular, @Filial, 1, @Data FROM Registo_Clientes WHERE ID = @ID", args) = 0 Then
                            Throw New Exception("O registo não foi encontrado.")
                        End If
                        ' The address copies the sign-up's contact and postal fields, tags Tipo
                        ' and Descricao as 'Registo', and links to the new entity through
                        ' @Entidade.
                        Executar("INSERT INTO Entidades_Moradas (ID, Entidade, Tipo, Descricao, Nome, Contacto, Telefone, Email, Morada1, CodigoPostal, Cidade, Pais) " &
                                 "SELECT @Morada, @Entidade, 'Registo', 'Registo', Nome, Contacto, Telefone, Email, Morada, Codigo_Postal, Localidade, Pais " &
                                 "FROM Registo_Clientes WHERE ID = @ID", args)
                        Executar("UPDATE Registo_Clientes SET Convertido = 1 WHERE ID = @ID", args)
                    End Sub)
    End Sub

    ''' <summary>Records a web sign-up (a row of Registo_Clientes) and returns whether its NIF belongs to a VIP entity.</summary>
    Public Function InserirRegisto(Registo As Entidade) As Boolean
        ' Registo.Morada and its inner Morada must both be set; a Nothing Particular is stored as
        ' False.
        Dim m = Registo.Morada.Morada
        dalRegisto_Clientes.GetInstance().Inserir(New clsRegisto_Clientes With {
            .Nome = Registo.Nome, .NIF = Registo.NIF, .Particular = Registo.Particular.GetValueOrDefault(), .Contacto = m.Contacto, .Telefone = m.Telefone,
            .Email = m.Email, .Morada = m.Morada1, .Codigo_Postal = m.CodigoPostal, .Localidade = m.Cidade, .Pais = m.Pais})
        ' The sign-up is recorded whatever this returns; the VIP lookup matches any entity with
        ' the same NIF, whether active or not.
        Return Escalar("SELECT 1 FROM Entidades WHERE NIF = @NIF AND VIP = 1", Registo) IsNot Nothing
    End Function

End Class
