''' <summary>
''' Persists user accounts and the data hung off them: the Utilizadores row, its pickup-day,
''' permission and third-party-account child rows, logins, audit entries, accepted terms and alerts,
''' histories and price-table lookups. Writes that touch several tables run inside EmTransacao. In
''' those, GravarListas rewrites the child lists after the main row, and operator edits end with an
''' audit row from Registar. Colunas drives both the insert and the update column lists, so the two
''' stay in step. Login runs through Entrar, which checks the credentials, records the login and
''' then reloads the user with its child lists through FichaCompleta. Table and quote calls are
''' handed on to dalServicos.
''' </summary>
Public Class dalUtilizadores
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalUtilizadores

    Public Shared Function GetInstance() As dalUtilizadores
        Return Instancia
    End Function

    ''' <summary>
    ''' These are the columns, all except Username, that Inserir writes and Alterar overwrites.
    ''' Username stays out because Alterar matches on it. Alterar sets every listed column, not only
    ''' the ones a caller changed, so the record passed in needs all its fields loaded, for example
    ''' from Ficha.
    ''' </summary>
    Private Shared ReadOnly Colunas As String() = {"Password", "Nome", "Cargo", "Filial", "Ativo", "Entidade", "NIF", "Contacto", "Telefone",
        "Morada", "Pais", "Codigo_Postal", "Localidade", "Email", "Particular", "Notas", "HoraLimiteRecolha", "FichaValidada", "Conta_Faturacao",
        "FaturacaoConsolidada", "EnvioMassivo", "AcessoNegadoCE", "UPS_Conta", "UPS_User", "UPS_Pass", "ContaTerceiros", "PagamentoPortes",
        "PagamentoDespesasAlfandegarias", "PagamentoDespesasAlfandegariasConta", "AgenciaEnvialia", "CodigoClienteEnvialia", "AgenciaTipsa",
        "CodigoClienteTipsa", "TalnoNixConta", "CTTExpressoConta", "CTTExpressoCentro", "EmailQuantumView", "ConverterInterno",
        "ConverterNacional", "ConverterEspanha", "BloquearAlteracaoServico", "Desconto_Taxa_Combustivel", "Desconto_Contra_Reembolso_Nacional",
        "Desconto_Contra_Reembolso_Internacional", "Desconto_Seguro_Nacional", "Desconto_Seguro_Internacional", "SeguroNacionalData",
        "SeguroInternacionalData", "ContaSuspensa", "MotivoSuspensao", "LogisticaModeloEmailValidacaoPackingList", "EmailsValidacaoPackingList"}

    ''' <summary>
    ''' Appends an audit row naming the user changed, the kind of change and who made it, stamped
    ''' with the local time from Now. Alterar, GravarNotas and AlterarUtilizadorHoraLimiteRecolha
    ''' call it inside their transaction.
    ''' </summary>
    Private Shared Sub Registar(Utilizador As String, Operacao As String, Operador As String)
        Executar("INSERT INTO Utilizadores_Log (Utilizador, Operacao, Operador, Data) VALUES (@Utilizador, @Operacao, @Operador, @Data)",
                 "Utilizador", Utilizador, "Operacao", Operacao, "Operador", Operador, "Data", Now)
    End Sub

    ''' <summary>Replaces the user's pickup days, permissions and third-party accounts with those of the record (a list left Nothing is kept).</summary>
    Private Shared Sub GravarListas(umUtilizador As clsUtilizadores)
        ' Each list is cast to IEnumerable so that three different element types fit one array of
        ' (table, columns, list) tuples.
        Dim listas = {("Utilizadores_DiasRecolha", "Dia, DataInicial, DataFinal, DataInicial2, DataFinal2", CType(umUtilizador.DiasRecolha, IEnumerable)),
                      ("Utilizadores_Permissoes", "Permissao", CType(umUtilizador.Permissoes, IEnumerable)),
                      ("Utilizadores_ContasTerceiros", "Conta, CodigoPostal, Pais", CType(umUtilizador.ContasTerceiros, IEnumerable))}
        ' An empty list still deletes all of the user's existing rows in that table and inserts
        ' none. Only a list left Nothing is skipped.
        For Each l In listas.Where(Function(x) x.Item3 IsNot Nothing)
            Executar("DELETE FROM " & l.Item1 & " WHERE Utilizador = @Username", umUtilizador)
            For Each item In l.Item3
                ' The parameter list is built from the column list: the leading @ plus Replace(",
                ' ", ", @") turns "Conta, CodigoPostal, Pais" into "@Conta, @CodigoPostal, @Pais".
                ' Username is given explicitly, and the item is passed for the remaining values.
                Executar("INSERT INTO " & l.Item1 & " (Utilizador, " & l.Item2 & ") VALUES (@Username, @" & l.Item2.Replace(", ", ", @") & ")",
                         "Username", umUtilizador.Username, item)
            Next
        Next
    End Sub

    Public Sub Inserir(umUtilizador As clsUtilizadores)
        EmTransacao(Sub()
                        ' With Colunas starting {"Password", "Nome", ...} this builds "(Username,
                        ' Password, Nome, ...) VALUES (@Username, @Password, @Nome, ...)". The
                        ' main row goes in before GravarListas writes the child rows that refer to
                        ' it.
                        Executar("INSERT INTO Utilizadores (Username, " & String.Join(", ", Colunas) & ") VALUES (@Username, @" & String.Join(", @", Colunas) & ")", umUtilizador)
                        GravarListas(umUtilizador)
                    End Sub)
    End Sub

    Public Sub Alterar(umUtilizador As clsUtilizadores, Operador As String)
        EmTransacao(Sub()
                        ' Each column becomes "c = @c", e.g. "Password = @Password, Nome = @Nome",
                        ' so one UPDATE rewrites the whole row. The child lists and the audit row
                        ' follow in the same transaction.
                        Executar("UPDATE Utilizadores SET " & String.Join(", ", Colunas.Select(Function(c) c & " = @" & c)) & " WHERE Username = @Username", umUtilizador)
                        GravarListas(umUtilizador)
                        Registar(umUtilizador.Username, "Alterar", Operador)
                    End Sub)
    End Sub

    Public Sub Eliminar(Username As String)
        EmTransacao(Sub()
                        ' Child rows are deleted first, then the user row, all in one transaction.
                        ' No audit row is written for a delete.
                        For Each nome In {"Utilizadores_DiasRecolha", "Utilizadores_Permissoes", "Utilizadores_ContasTerceiros"}
                            Executar("DELETE FROM " & nome & " WHERE Utilizador = @Username", "Username", Username)
                        Next
                        Executar("DELETE FROM Utilizadores WHERE Username = @Username", "Username", Username)
                    End Sub)
    End Sub

    Public Function Lista() As List(Of clsUtilizadores)
        Return ListaDe(Of clsUtilizadores)("SELECT * FROM Utilizadores ORDER BY Username")
    End Function

    Public Function Ficha(Username As String) As clsUtilizadores
        Return FichaDe(Of clsUtilizadores)("SELECT * FROM Utilizadores WHERE Username = @Username", "Username", Username)
    End Function

    Public Function FichaCompleta(Username As String) As clsUtilizadores
        Dim umUtilizador = Ficha(Username)
        ' An unknown username returns Nothing before any list query runs.
        If umUtilizador Is Nothing Then Return Nothing
        umUtilizador.DiasRecolha = ListaDe(Of DiaRecolha)("SELECT * FROM Utilizadores_DiasRecolha WHERE Utilizador = @Username ORDER BY Dia", "Username", Username)
        ' The LEFT JOIN keeps a permission that has no PermissoesSistema entry; its Descricao is
        ' then null.
        umUtilizador.Permissoes = ListaDe(Of PermissaoSistema)("SELECT p.Permissao, s.Descricao FROM Utilizadores_Permissoes p " &
            "LEFT JOIN PermissoesSistema s ON s.Permissao = p.Permissao WHERE p.Utilizador = @Username ORDER BY p.Permissao", "Username", Username)
        umUtilizador.ContasTerceiros = ListaDe(Of clsContaTerceiros)("SELECT * FROM Utilizadores_ContasTerceiros WHERE Utilizador = @Username", "Username", Username)
        Return umUtilizador
    End Function

    ''' <summary>
    ''' Login and LoginMassivo share this method. Because it is Shared, it reaches the instance
    ''' method FichaCompleta through GetInstance.
    ''' </summary>
    Private Shared Function Entrar(Utilizador As String, Password As String, Aplicacao As String, Versao As String, Massivo As Boolean) As clsUtilizadores
        ' The user must exist with this exact password and Ativo = 1. When Massivo is False the
        ' last condition holds for everyone; when True, only users with EnvioMassivo = 1 pass.
        Dim umUtilizador = FichaDe(Of clsUtilizadores)("SELECT * FROM Utilizadores WHERE Username = @Utilizador AND Password = @Password " &
            "AND Ativo = 1 AND (@Massivo = 0 OR EnvioMassivo = 1)", "Utilizador", Utilizador, "Password", Password, "Massivo", Massivo)
        ' A failed login writes no Logins row.
        If umUtilizador Is Nothing Then Return Nothing
        Executar("INSERT INTO Logins (Utilizador, Aplicacao, Versao, Massivo, Data) VALUES (@Utilizador, @Aplicacao, @Versao, @Massivo, @Data)",
                 "Utilizador", umUtilizador.Username, "Aplicacao", Aplicacao, "Versao", Versao, "Massivo", Massivo, "Data", Now)
        ' The row from the check is dropped and the user is loaded again, so the caller gets
        ' DiasRecolha, Permissoes and ContasTerceiros filled.
        Return GetInstance().FichaCompleta(umUtilizador.Username)
    End Function

    Public Function Login(Utilizador As String, Password As String, Aplicacao As String, Versao As String) As clsUtilizadores
        Return Entrar(Utilizador, Password, Aplicacao, Versao, False)
    End Function

    Public Function LoginMassivo(Utilizador As String, Password As String, Aplicacao As String, Versao As String) As clsUtilizadores
        Return Entrar(Utilizador, Password, Aplicacao, Versao, True)
    End Function

    ''' <summary>
    ''' Returns the number of rows updated. It is 0 when the user is unknown or the old password
    ''' does not match, which lets the caller detect a wrong old password.
    ''' </summary>
    Public Function Alterar_Password(Utilizador As String, Password_Antiga As String, Password_Nova As String) As Integer
        Return Executar("UPDATE Utilizadores SET Password = @Password_Nova WHERE Username = @Utilizador AND Password = @Password_Antiga",
                        "Utilizador", Utilizador, "Password_Antiga", Password_Antiga, "Password_Nova", Password_Nova)
    End Function

    ''' <summary>
    ''' Unlike Alterar_Password there is no old-password check. The result is 0 for an unknown user.
    ''' </summary>
    Public Function Reset_Password(Utilizador As String, Password_Nova As String) As Integer
        Return Executar("UPDATE Utilizadores SET Password = @Password_Nova WHERE Username = @Utilizador", "Utilizador", Utilizador, "Password_Nova", Password_Nova)
    End Function

    Public Function Pesquisa_Nome(Username As String) As clsSimples
        Return FichaDe(Of clsSimples)("SELECT Username AS Codigo, Nome AS Descricao FROM Utilizadores WHERE Username = @Username", "Username", Username)
    End Function

    Public Function Pesquisa_Nome_Conta_Faturacao(Conta_Faturacao As String) As clsSimples
        ' Looks up the user whose Username equals the billing account code and returns its code
        ' and name.
        Return FichaDe(Of clsSimples)("SELECT Username AS Codigo, Nome AS Descricao FROM Utilizadores WHERE Username = @Conta", "Conta", Conta_Faturacao)
    End Function

    ''' <summary>Creates the client account codigo from the sign-up IDRegisto, with a new password, and returns that password.</summary>
    Public Function RegistarPedidoCliente(IDRegisto As String, codigo As String, Filial As String) As String
        ' Format "N" gives 32 hex digits without hyphens, and the password is the first 8 of them.
        ' It is made outside the transaction so it can be returned afterwards.
        Dim password = Guid.NewGuid().ToString("N").Substring(0, 8)
        EmTransacao(Sub()
                        ' INSERT ... SELECT copies the sign-up's contact fields into a new active
                        ' client row with the given code, password and branch. It affects 0 rows
                        ' when no Registo_Clientes row has that ID.
                        If Executar("INSERT INTO Utilizadores (Username, Password, Filial, Ativo, Cargo, Nome, NIF, Contacto, Telefone, Email, Morada, " &
                                    "Codigo_Postal, Localidade, Pais, Particular) SELECT @codigo, @Password, @Filial, 1, 'Cliente', Nome, NIF, Contacto, " &
                                    "Telefone, Email, Morada, Codigo_Postal, Localidade, Pais, Particular FROM Registo_Clientes WHERE ID = @ID",
                                    "codigo", codigo, "Password", password, "Filial", Filial, "ID", IDRegisto) = 0 Then
                            ' Thrown inside EmTransacao, before the sign-up is marked as
                            ' converted.
                            Throw New Exception("O registo não foi encontrado.")
                        End If
                        Executar("UPDATE Registo_Clientes SET Convertido = 1 WHERE ID = @ID", "ID", IDRegisto)
                    End Sub)
        Return password
    End Function

    Public Function ListaClientesFilia(Filial As String) As List(Of String)
        ' Returns only clients (Cargo 'Cliente') of that branch, as plain usernames.
        Return Textos("SELECT Username FROM Utilizadores WHERE Cargo = 'Cliente' AND Filial = @Filial ORDER BY Username", "Filial", Filial)
    End Function

    Public Function getHistoricoCartasPorte(Cliente As String, DataInicial As DateTime, DataFinal As DateTime) As DataTable
        ' getHistoricoCartasPorte and getHistoricoCartasPorte2 share SqlHistorico and differ only
        ' in returning a DataTable or typed rows.
        Return Tabela(SqlHistorico, "Cliente", Cliente, "DataInicial", DataInicial, "DataFinal", DataFinal)
    End Function

    Public Function getHistoricoCartasPorte2(Cliente As String, DataInicial As DateTime, DataFinal As DateTime) As List(Of CartaPorteHistorico)
        Return ListaDe(Of CartaPorteHistorico)(SqlHistorico, "Cliente", Cliente, "DataInicial", DataInicial, "DataFinal", DataFinal)
    End Function

    ''' <summary>
    ''' Volumes counts each waybill's packages by series and number. date() on both sides compares
    ''' calendar days, so waybills late on the final day are included even when DataFinal is at
    ''' midnight.
    ''' </summary>
    Private Const SqlHistorico As String = "SELECT c.Carta_Porte, c.Data, c.Servico, c.NomeDestinatario, c.PaisDestinatario, " &
        "(SELECT COUNT(*) FROM CP_Pacotes p WHERE p.Serie = c.Serie AND p.Carta_Porte = c.Carta_Porte) AS Volumes, c.Total_Kgs AS Peso, c.Estado " &
        "FROM Cartas_Porte c WHERE c.Cliente = @Cliente AND date(c.Data) BETWEEN date(@DataInicial) AND date(@DataFinal) ORDER BY c.Data"

    Public Function getHistoricoRecolhas(Cliente As String, DataInicial As DateTime, DataFinal As DateTime) As DataTable
        ' Uses the same whole-day comparison as SqlHistorico, applied to the requested pickup
        ' date.
        Return Tabela("SELECT * FROM Recolhas WHERE Cliente = @Cliente AND date(DataRecolhaPedida) BETWEEN date(@DataInicial) AND date(@DataFinal) ORDER BY DataRecolhaPedida",
                      "Cliente", Cliente, "DataInicial", DataInicial, "DataFinal", DataFinal)
    End Function

    Public Function verSeAcessoNegadoCE(Utilizador As String) As Boolean
        ' If falls back to 0L when Escalar yields Nothing, for example for an unknown user, which
        ' then reads as False.
        Return CBool(If(Escalar("SELECT AcessoNegadoCE FROM Utilizadores WHERE Username = @Utilizador", "Utilizador", Utilizador), 0L))
    End Function

    Private Const SqlPorAceitar As String = "SELECT * FROM TermosEAlertas t WHERE t.Ativo = 1 AND (@Tipo IS NULL OR t.Tipo = @Tipo) AND NOT EXISTS " &
        "(SELECT 1 FROM TermosEAlertas_Aceites a WHERE a.Cliente = @Cliente AND a.Versao = t.Versao) ORDER BY t.Data DESC"

    Public Function getTermosAtivos(Cliente As String) As Termo
        ' Filters to Tipo "Termo". getAlertaAtivo runs the same query for "Alerta".
        Return FichaDe(Of Termo)(SqlPorAceitar, "Cliente", Cliente, "Tipo", "Termo")
    End Function

    Public Function getAlertaAtivo(Cliente As String) As Alerta
        Return FichaDe(Of Alerta)(SqlPorAceitar, "Cliente", Cliente, "Tipo", "Alerta")
    End Function

    Public Function getTermosEAlertaAtivos(Cliente As String) As List(Of TermoEAlerta)
        Return ListaDe(Of TermoEAlerta)(SqlPorAceitar, "Cliente", Cliente, "Tipo", Nothing)
    End Function

    Public Function ValidarTermosAlertasAtivosClienteAceites(Cliente As String) As Boolean
        ' True when nothing of either type is pending for the client.
        Return getTermosEAlertaAtivos(Cliente).Count = 0
    End Function

    Private Shared Sub AceitarTipo(Cliente As String, Tipo As String)
        ' Records one acceptance for each active version of the type that is still pending. The
        ' NOT EXISTS means a second call adds nothing. Confirmado is stored as '1'.
        Executar("INSERT INTO TermosEAlertas_Aceites (Cliente, Versao, Confirmado, Data) SELECT @Cliente, t.Versao, '1', @Data FROM TermosEAlertas t " &
                 "WHERE t.Ativo = 1 AND t.Tipo = @Tipo AND NOT EXISTS (SELECT 1 FROM TermosEAlertas_Aceites a WHERE a.Cliente = @Cliente AND a.Versao = t.Versao)",
                 "Cliente", Cliente, "Tipo", Tipo, "Data", Now)
    End Sub

    Public Sub AceitarTermos(Cliente As String)
        AceitarTipo(Cliente, "Termo")
    End Sub

    Public Sub AceitarAlerta(Cliente As String)
        AceitarTipo(Cliente, "Alerta")
    End Sub

    Public Sub AceitarTermoEAlerta(Cliente As String, Versao As String, Confirmado As String)
        ' Unlike AceitarTipo, this inserts without looking at earlier acceptances, so accepting
        ' the same version twice gives two rows.
        Executar("INSERT INTO TermosEAlertas_Aceites (Cliente, Versao, Confirmado, Data) VALUES (@Cliente, @Versao, @Confirmado, @Data)",
                 "Cliente", Cliente, "Versao", Versao, "Confirmado", Confirmado, "Data", Now)
    End Sub

    ''' <summary>The client's record with the terms and alerts it has accepted (in TermosEAlertas).</summary>
    Public Function FichaTermosEAlertas(Codigo As String) As clsUtilizadores
        Dim umUtilizador = Ficha(Codigo)
        If umUtilizador IsNot Nothing Then
            ' The inner joins leave out acceptances whose Versao or client has no matching row.
            ' rowid orders acceptances that share the same Data.
            umUtilizador.TermosEAlertas = ListaDe(Of UtilizadorTermoEAlerta)("SELECT a.Cliente, u.Nome, a.Versao, t.Tipo, t.Texto, a.Confirmado, a.Data " &
                "FROM TermosEAlertas_Aceites a JOIN TermosEAlertas t ON t.Versao = a.Versao JOIN Utilizadores u ON u.Username = a.Cliente " &
                "WHERE a.Cliente = @Codigo ORDER BY a.Data, a.rowid", "Codigo", Codigo)
        End If
        Return umUtilizador
    End Function

    Public Function getCarregarAvisoExtendAreaUtilizador(Codigo_Postal As String, PaisOrigem As String, Localidade As String) As List(Of String)
        ' The country must match. Then either the postal code falls within a row's range, or the
        ' row's Localidade matches case-insensitively. Rows with a null Localidade can only match
        ' by range.
        Return Textos("SELECT Aviso FROM AvisosAreaEstendida WHERE Pais = @Pais AND ((@CodigoPostal BETWEEN CodigoPostalInicial AND CodigoPostalFinal) " &
                      "OR (Localidade IS NOT NULL AND Localidade = @Localidade COLLATE NOCASE))",
                      "Pais", PaisOrigem, "CodigoPostal", Codigo_Postal, "Localidade", Localidade)
    End Function

    Public Sub ValidarFicha(Ficha As clsUtilizadores)
        ' Only the listed contact fields change. FichaValidada takes the current time from the
        ' Data pair, and the rest come from the record.
        Executar("UPDATE Utilizadores SET Nome = @Nome, Contacto = @Contacto, Telefone = @Telefone, Morada = @Morada, Pais = @Pais, " &
                 "Codigo_Postal = @Codigo_Postal, Localidade = @Localidade, Email = @Email, FichaValidada = @Data WHERE Username = @Username",
                 "Data", Now, Ficha)
    End Sub

    Public Sub CopiarAgenda(Origem As String, Destino As String)
        ' Copies every address of Origem to Destino. Each copy gets a new random ID_Endereco from
        ' SQLite's randomblob, written as lowercase hex in 8-4-4-4-12 groups (4, 2, 2, 2 and 6
        ' random bytes).
        Executar("INSERT INTO Enderecos (" & ColunasAgenda & ", ID_Endereco, Cliente) SELECT " & ColunasAgenda & ", lower(hex(randomblob(4)) || '-' || " &
                 "hex(randomblob(2)) || '-' || hex(randomblob(2)) || '-' || hex(randomblob(2)) || '-' || hex(randomblob(6))), @Destino FROM Enderecos WHERE Cliente = @Origem",
                 "Origem", Origem, "Destino", Destino)
    End Sub

    ''' <summary>
    ''' These columns are copied unchanged by CopiarAgenda. ID_Endereco and Cliente are set
    ''' separately.
    ''' </summary>
    Private Const ColunasAgenda As String = "Codigo, Nome, Morada1, CodigoPostal, Cidade, Pais, Telefone, USA_Estado"

    Public Function getFaturacaoConsolidadeUsers() As List(Of String)
        Return Textos("SELECT Username FROM Utilizadores WHERE FaturacaoConsolidada = 1 ORDER BY Username")
    End Function

    Public Function ListaSimplesCargo(Cargo As String, Filial As String) As List(Of clsSimples)
        ' Lists active users of one role and branch as code/name pairs sorted by name.
        ' ListaSimplesCargo2 runs the same filter but returns full records.
        Return ListaDe(Of clsSimples)("SELECT Username AS Codigo, Nome AS Descricao FROM Utilizadores WHERE Cargo = @Cargo AND Filial = @Filial AND Ativo = 1 ORDER BY Nome",
                                      "Cargo", Cargo, "Filial", Filial)
    End Function

    Public Function ListaSimplesCargo2(Cargo As String, Filial As String) As List(Of clsUtilizadores)
        Return ListaDe(Of clsUtilizadores)("SELECT * FROM Utilizadores WHERE Cargo = @Cargo AND Filial = @Filial AND Ativo = 1 ORDER BY Nome",
                                           "Cargo", Cargo, "Filial", Filial)
    End Function

    Public Function ListaEstafetasAtivos() As List(Of clsUtilizadores)
        Return ListaDe(Of clsUtilizadores)("SELECT * FROM Utilizadores WHERE Cargo = 'Estafeta' AND Ativo = 1 ORDER BY Nome")
    End Function

    Public Function listaClientesSimples() As List(Of clsSimples)
        Return ListaDe(Of clsSimples)("SELECT Username AS Codigo, Nome AS Descricao FROM Utilizadores WHERE Cargo = 'Cliente' ORDER BY Username")
    End Function

    Public Function PesquisaClientesNome(nome As String) As List(Of clsSimples)
        ' Matches any part of Nome, so "Central" finds "Livraria Central". An empty nome matches
        ' every client.
        Return ListaDe(Of clsSimples)("SELECT Username AS Codigo, Nome AS Descricao FROM Utilizadores WHERE Cargo = 'Cliente' AND " &
                                      "Nome LIKE '%' || @nome || '%' ORDER BY Nome", "nome", nome)
    End Function

    Public Sub GravarNotas(Codigo As String, Notas As String, Operador As String)
        EmTransacao(Sub()
                        ' The notes update and its audit row commit together.
                        Executar("UPDATE Utilizadores SET Notas = @Notas WHERE Username = @Codigo", "Codigo", Codigo, "Notas", Notas)
                        Registar(Codigo, "Notas", Operador)
                    End Sub)
    End Sub

    Public Sub AlterarUtilizadorHoraLimiteRecolha(Utilizador As String, HoraLimiteRecolha As DateTime, Operador As String)
        EmTransacao(Sub()
                        ' Stores the full DateTime given and logs the change in the same
                        ' transaction.
                        Executar("UPDATE Utilizadores SET HoraLimiteRecolha = @Hora WHERE Username = @Utilizador", "Utilizador", Utilizador, "Hora", HoraLimiteRecolha)
                        Registar(Utilizador, "HoraLimiteRecolha", Operador)
                    End Sub)
    End Sub

    Public Sub InserirLog(Cliente As String, Emails As String, Servicos As String, Operador As String, ID_Documento As Guid)
        Executar("INSERT INTO Tabelas_Email_Log (Cliente, Emails, Servicos, Operador, ID_Documento, Data) VALUES (@Cliente, @Emails, @Servicos, @Operador, @ID_Documento, @Data)",
                 "Cliente", Cliente, "Emails", Emails, "Servicos", Servicos, "Operador", Operador, "ID_Documento", ID_Documento, "Data", Now)
    End Sub

    Public Sub InserirHistoricoTabelasEmail(ID As Guid, Documento As SqlTypes.SqlBinary, Operador As String, Cliente As String, Emails As String, Servicos As String)
        ' SqlBinary.Value throws on a null SqlBinary, so IsNull is checked first and Nothing is
        ' stored instead.
        Executar("INSERT INTO Tabelas_Email_Historico (ID, Documento, Operador, Cliente, Emails, Servicos, Data) VALUES (@ID, @Documento, @Operador, @Cliente, @Emails, @Servicos, @Data)",
                 "ID", ID, "Documento", If(Documento.IsNull, Nothing, Documento.Value), "Operador", Operador, "Cliente", Cliente, "Emails", Emails,
                 "Servicos", Servicos, "Data", Now)
    End Sub

    Public Function ListaVolumetria(Empresa As String) As List(Of clsVolumetriaServico)
        ' Returns only volumetry rows whose service belongs to the given Empresa.
        Return ListaDe(Of clsVolumetriaServico)("SELECT v.* FROM Volumetria v JOIN Servicos s ON s.Servico = v.Servico WHERE s.Empresa = @Empresa " &
                                                "ORDER BY v.Servico, v.Cliente", "Empresa", Empresa)
    End Function

    Public Function getTabelas(Codigo As String) As List(Of ClienteServicoPrecos)
        ' getTabelas and getTabelasInativas differ only in the last argument passed to
        ' dalServicos.Tabelas: True here, False there.
        Return dalServicos.Tabelas(Of ClienteServicoPrecos)(False, Codigo, True)
    End Function

    Public Function getTabelasInativas(Codigo As String) As List(Of ClienteServicoPrecos)
        Return dalServicos.Tabelas(Of ClienteServicoPrecos)(False, Codigo, False)
    End Function

    Public Function getTabelaHistorico() As DataTable
        Return Tabela("SELECT * FROM Tabelas_Historico ORDER BY Data DESC")
    End Function

    Public Function TemTabelaPrecos(Codigo As String, Servico As String) As Boolean
        ' True when Escalar returns anything, that is, when an active Clientes_Servicos row exists
        ' for the client and service.
        Return Escalar("SELECT 1 FROM Clientes_Servicos WHERE Cliente = @Codigo AND Servico = @Servico AND Ativo = 1", "Codigo", Codigo, "Servico", Servico) IsNot Nothing
    End Function

    Public Function ValorCustoAdicional(Codigo As String, Servico As String, CustoAdicional As String) As clsCustosAdicionais
        ' The LEFT JOIN keeps a client cost that has no CustosAdicionais entry; its Descricao is
        ' then null.
        Return FichaDe(Of clsCustosAdicionais)("SELECT c.CustoAdicional, a.Descricao, c.Valor, c.ValorKg FROM Clientes_CustosAdicionais c " &
            "LEFT JOIN CustosAdicionais a ON a.CustoAdicional = c.CustoAdicional WHERE c.Cliente = @Codigo AND c.Servico = @Servico AND c.CustoAdicional = @CustoAdicional",
            "Codigo", Codigo, "Servico", Servico, "CustoAdicional", CustoAdicional)
    End Function

    Public Sub EliminarTabelas(Codigo As String, Servico As String, Operador As String)
        dalServicos.EliminarTabela(False, Codigo, Servico, Operador)
    End Sub

    Public Sub EliminarTabelasTodas(Codigo As String, Operador As String)
        ' Makes the same call as EliminarTabelas but with Servico set to Nothing.
        dalServicos.EliminarTabela(False, Codigo, Nothing, Operador)
    End Sub

    ''' <summary>Prices the request for each service open to the client, with the extra costs of the options asked for (codes COD, SEGURO, DAC,
    ''' PARTICULARES, SAIDASABADO, ENTREGASABADO of CustosAdicionais).</summary>
    Public Function PedirCotacao(umPedido As PedidoCotacao) As List(Of CotacaoValor)
        ' Keeps the codes whose flag is set: with COD and Seguro ticked, the list is {"COD",
        ' "SEGURO"}.
        Dim codigos = {("COD", umPedido.COD), ("SEGURO", umPedido.Seguro), ("DAC", umPedido.DAC), ("PARTICULARES", umPedido.EntregaParticulares),
                       ("SAIDASABADO", umPedido.SaidaSabado), ("ENTREGASABADO", umPedido.EntregaSabado)}.Where(Function(x) x.Item2).Select(Function(x) x.Item1).ToList()
        Dim lista = dalServicos.Cotar(umPedido.Cliente, umPedido.PaisDestino, umPedido.TipoPacote, umPedido.Volumes, umPedido.Peso, umPedido.Comprimento,
                                      umPedido.Largura, umPedido.Altura)
        ' Quotes that came back with Erros are returned without Extras or ValorTotal.
        For Each c In lista.Where(Function(x) x.Erros Is Nothing)
            c.Extras = dalServicos.Extras(umPedido.Cliente, c.Servico, codigos, c.PesoTaxavel)
            ' A ValorFinal of 10 with extras of 2 and 1.5 gives a ValorTotal of 13.5. An empty
            ' Extras list adds 0.
            c.ValorTotal = c.ValorFinal + c.Extras.Sum(Function(e) e.ValorFinal)
        Next
        Return lista
    End Function

    Public Sub RegistoResposta(Cliente As String, Resposta As String)
        Executar("INSERT INTO Inqueritos_Respostas (Cliente, Resposta, Data) VALUES (@Cliente, @Resposta, @Data)", "Cliente", Cliente, "Resposta", Resposta, "Data", Now)
    End Sub

    Public Function GetSeClienteResposta(Cliente As String) As List(Of RespostaInquerito)
        Return ListaDe(Of RespostaInquerito)("SELECT * FROM Inqueritos_Respostas WHERE Cliente = @Cliente ORDER BY Data", "Cliente", Cliente)
    End Function

    Public Function getPermissoesSistema() As List(Of PermissaoSistema)
        Return ListaDe(Of PermissaoSistema)("SELECT * FROM PermissoesSistema ORDER BY Permissao")
    End Function

End Class
