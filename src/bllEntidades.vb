' Validates customer entity records and their addresses before they are saved through the DAL
' singletons, and otherwise forwards reads, deletions and conversions straight to those
' singletons. Entity validation first gathers missing code and type messages into one exception,
' then checks the invoice e-mail list, each pickup day's time windows and the external account
' settings, turning empty account strings into Nothing on the record itself. Adding an attachment
' copies the file into the configured folder under a fresh GUID name before the record is written,
' while deleting one removes the record before the file. Two account-list classes hold a shared
' list that is reloaded when it is empty or older than one hour.
Imports System.IO
Imports Transportes.[Global].Common

Public Class Entidades
    ''' <summary>
    ''' Only the code and Particular checks are combined: if both are missing, one exception carries
    ''' two newline-separated messages. Every later check throws on its own first failure. The
    ''' record is changed in place, so Gravar hands the normalised ContasExternas values to the DAL.
    ''' </summary>
    Public Shared Sub Validar(registo As Classes.Entidade)
        Dim erros As String = ""

        If registo Is Nothing Then Throw New Exception("Registo Inválido")
        ' Only Nothing is rejected here, so an empty code passes.
        If registo.Codigo Is Nothing Then erros &= "Tem de especificar o código." & vbNewLine
        If Not registo.Particular.HasValue Then erros &= "Tem de especificar se o cliente é empresarial ou particular." & vbNewLine

        If erros <> "" Then Throw New Exception(erros)

        If Not String.IsNullOrEmpty(registo.EnvioFaturaAutomaticaEmails) Then
            Dim emails As List(Of String) = registo.EnvioFaturaAutomaticaEmails.Split(";"c).ToList
            emails.ForEach(Sub(email) ValidatorHelper.Email(email))
        End If

        If registo.DiasRecolha IsNot Nothing Then
            registo.DiasRecolha.ForEach(
                Sub(x)
                    ' A start equal to the end is accepted. Each message is prefixed with the
                    ' day's name taken from eDiasRecolha.
                    If x.DataInicial > x.DataFinal Then
                        Throw New Exception(String.Format("{0}: Horário inválido", System.Enum.GetName(GetType(Classes.eDiasRecolha), x.Dia)))
                    End If

                    ' AndAlso binds tighter than OrElse, so this fails when exactly one bound of
                    ' the second window is set. Both set or both missing pass.
                    If x.DataInicial2 IsNot Nothing AndAlso x.DataFinal2 Is Nothing _
                        OrElse x.DataInicial2 Is Nothing AndAlso x.DataFinal2 IsNot Nothing Then
                        Throw New Exception(String.Format("{0}: Horário alternativo inválido", System.Enum.GetName(GetType(Classes.eDiasRecolha), x.Dia)))
                    End If

                    ' With both bounds present, the second window is rejected when its start comes
                    ' after its end, as with the first window.
                    If x.DataInicial2 IsNot Nothing AndAlso x.DataFinal2 IsNot Nothing AndAlso (x.DataInicial2 > x.DataFinal2) Then
                        Throw New Exception(String.Format("{0}: Horário alternativo inválido", System.Enum.GetName(GetType(Classes.eDiasRecolha), x.Dia)))
                    End If

                    ' The second window's start must not fall inside the first window or before
                    ' its start. Only a start equal to the first window's end is accepted.
                    ' Example: with a first window of 09:00–12:00, a second start of 09:00,
                    ' 10:00 or 08:00 is rejected, while 12:00 passes.
                    ' Only the start of the second window is tested here.
                    If x.DataInicial2 IsNot Nothing AndAlso ((x.DataInicial2 >= x.DataInicial AndAlso x.DataInicial2 < x.DataFinal) _
                        OrElse x.DataInicial2 < x.DataInicial) Then
                        Throw New Exception(String.Format("{0}: Horário alternativo inválido", System.Enum.GetName(GetType(Classes.eDiasRecolha), x.Dia)))
                    End If
                End Sub)
        End If

        If registo.ContasExternas IsNot Nothing Then
            ' Empty strings become Nothing, so the UPSUser test below and the DAL both see a
            ' missing value in the same form.
            registo.ContasExternas.UPSUser = If(String.IsNullOrEmpty(registo.ContasExternas.UPSUser), Nothing, registo.ContasExternas.UPSUser)
            registo.ContasExternas.UPSPass = If(String.IsNullOrEmpty(registo.ContasExternas.UPSPass), Nothing, registo.ContasExternas.UPSPass)
            registo.ContasExternas.EnvialiaCodigoCliente = If(String.IsNullOrEmpty(registo.ContasExternas.EnvialiaCodigoCliente), Nothing, registo.ContasExternas.EnvialiaCodigoCliente)

            ' Only the value 1 requires an account; any other value passes with or without one.
            If registo.ContasExternas.UPSPagamentoPortes = 1 AndAlso String.IsNullOrEmpty(registo.ContasExternas.UPSPagamentoPortesConta) Then
                Throw New Exception("Tem de especificar a conta para o pagamento dos portes.")
            End If

            ' The customs rule is applied only when a UPS user remains after normalisation. The
            ' value 2 clears any stored account, and any other value requires one.
            If Not String.IsNullOrEmpty(registo.ContasExternas.UPSUser) Then
                If registo.ContasExternas.UPSPagamentoDespesasAlfandegarias = 2 Then
                    registo.ContasExternas.UPSPagamentoDespesasAlfandegariasConta = Nothing
                ElseIf String.IsNullOrEmpty(registo.ContasExternas.UPSPagamentoDespesasAlfandegariasConta) Then
                    Throw New Exception("Tem de especificar a conta para o pagamento das taxas alfandegárias.")
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Both the type and the description are checked before throwing, so a single exception can
    ''' report both gaps.
    ''' </summary>
    Public Shared Sub Validar(umaMorada As Classes.EntidadeMorada)
        Dim Erros As String = ""

        If umaMorada Is Nothing Then Throw New Exception("Morada inválida")
        If String.IsNullOrEmpty(umaMorada.Tipo) Then Erros &= "Tem de especificar o tipo do contacto." & vbNewLine
        If String.IsNullOrEmpty(umaMorada.Descricao) Then Erros &= "Tem de especificar uma descrição do contacto." & vbNewLine

        If Erros <> "" Then Throw New Exception(Erros)
    End Sub
    ''' <summary>
    ''' Validar runs first, so a failing record never reaches the DAL, and a passing one is saved
    ''' with the changes Validar made to it.
    ''' </summary>
    Public Shared Sub Gravar(umaEntidade As Classes.Entidade)
        Validar(umaEntidade)
        DAL.Entidades.GetInstance.Gravar(umaEntidade)
    End Sub
    Public Shared Sub Eliminar(Entidade As Guid, Operador As String)
        DAL.Entidades.GetInstance.Eliminar(Entidade, Operador)
    End Sub

    Public Shared Function Ficha(Entidade As Guid) As Classes.Entidade
        Return DAL.Entidades.GetInstance.Ficha(Entidade)
    End Function
    Public Shared Function Ficha(Codigo As String) As Classes.Entidade
        Return DAL.Entidades.GetInstance.Ficha(Codigo)
    End Function

    Public Shared Function ListaAtuaisEAntigos(Tipo As Classes.TiposEntidade?) As List(Of Classes.Entidade)
        Return DAL.Entidades.GetInstance.ListaAtuaisEAntigos(Tipo)
    End Function

    Public Shared Function Lista(Tipo As Classes.TiposEntidade?) As List(Of Classes.Entidade)
        Return DAL.Entidades.GetInstance.Lista(Tipo)
    End Function
    Public Shared Function ListaExtra(Tipo As Classes.TiposEntidade?) As List(Of Classes.EntidadeLista)
        Return DAL.Entidades.GetInstance.ListaExtra(Tipo)
    End Function

    Public Shared Function ListaEntidadesApoioCliente() As List(Of Classes.EntidadeLista)
        Return DAL.Entidades.GetInstance.ListaEntidadesApoioCliente()
    End Function

    Public Shared Function AreasNegocio() As List(Of String)
        Return DAL.Entidades.GetInstance.AreasNegocio()
    End Function

    Public Shared Function getTabelas(Codigo As String) As List(Of Classes.EntidadeServicoPrecos)
        Return DAL.Entidades.GetInstance.getTabelas(Codigo)
    End Function

    Public Shared Function getMorada(umaMorada As Classes.EntidadeMorada) As Classes.EntidadeMorada
        Return DAL.Entidades.GetInstance.getMorada(umaMorada)
    End Function
    Public Shared Sub GravarMorada(umaMorada As Classes.EntidadeMorada)
        Validar(umaMorada)
        DAL.Entidades.GetInstance.GravarMorada(umaMorada)
    End Sub
    Public Shared Sub EliminarMorada(umaMorada As Classes.EntidadeMorada)
        DAL.Entidades.GetInstance.EliminarMorada(umaMorada)
    End Sub

    Public Shared Function getMetodosEntrada() As List(Of Classes.MetodoEntrada)
        Return DAL.Entidades.GetInstance.getMetodosEntrada()
    End Function

    Public Shared Sub ConverterCliente(Entidade As Guid, CodigoCliente As String, Operador As String)
        DAL.Entidades.GetInstance.ConverterCliente(Entidade, CodigoCliente, Operador)
    End Sub
    Public Shared Sub ConverterRegisto(ID As Guid, CodigoEntidade As String, Filial As String)
        DAL.Entidades.GetInstance.ConverterRegisto(ID, CodigoEntidade, Filial)
    End Sub
    Public Shared Sub PedidoConversaoCliente(Entidade As Guid, Operador As String)
        DAL.Entidades.GetInstance.PedidoConversaoCliente(Entidade, Operador)
    End Sub

    Public Shared Function ExistePedidoConversaoCliente() As Boolean
        Return DAL.Entidades.GetInstance.ExistePedidoConversaoCliente()
    End Function

    ''' <summary>
    ''' The DAL's DataTable is returned as is, with no mapping to entity classes.
    ''' </summary>
    Public Shared Function ListaPedidoConversaoCliente() As DataTable
        Return DAL.Entidades.GetInstance.ListaPedidoConversaoCliente()
    End Function

    ''' <summary>
    ''' The database record is removed first. Any error from File.Delete is swallowed, so a file
    ''' that is missing or cannot be deleted still leaves the record removed and no exception
    ''' raised.
    ''' </summary>
    Public Shared Sub EliminarAnexo(umAnexo As Classes.EntidadeAnexo)
        DAL.Entidades.GetInstance.EliminarAnexo(umAnexo)
        Try
            File.Delete(umAnexo.Caminho)
        Catch ex As Exception
            ' silêncio!
        End Try
    End Sub

    Public Shared Sub EliminarTabelasEntidade(Codigo As String, Servico As String, Operador As String)
        DAL.Entidades.GetInstance.EliminarTabelasEntidade(Codigo, Servico, Operador)
    End Sub

    Public Shared Function getServicoPesosECustosAdicionaisEntidade(Servico As String, Codigo As String) As Classes.EntidadeServicoPrecos
        Return DAL.Entidades.GetInstance.getServicoPesosECustosAdicionaisEntidade(Servico, Codigo)
    End Function

    ''' <summary>
    ''' Checks run in order and throw at the first failure, before anything is copied. Nome keeps
    ''' the original file name, while Caminho is replaced, so "C:\in\tabela.pdf" is stored as
    ''' PastaTabelas plus a new GUID plus ".pdf". The GUID name keeps CopyTo, which does not
    ''' overwrite, from meeting an existing file. The caller's object holds the new path after this
    ''' returns.
    ''' </summary>
    Public Shared Sub InserirAnexo(umAnexo As Classes.EntidadeAnexo)
        If umAnexo Is Nothing Then Throw New Exception("Anexo inválido")
        If umAnexo.Entidade Is Nothing Then Throw New Exception("Entidade inválida")
        If Not File.Exists(umAnexo.Caminho) Then Throw New Exception("O ficheiro original não foi encontrado")
        If Not Directory.Exists(BLL.bllConfiguracao.Parametros.PastaTabelas) Then Throw New Exception("A pasta dos anexos não foi encontrada")

        Dim ficheiro As FileInfo = New FileInfo(umAnexo.Caminho)
        umAnexo.Nome = ficheiro.Name
        umAnexo.Caminho = Path.Combine(BLL.bllConfiguracao.Parametros.PastaTabelas, Guid.NewGuid.ToString & ficheiro.Extension)
        ficheiro.CopyTo(umAnexo.Caminho)

        DAL.Entidades.GetInstance.InserirAnexo(umAnexo)
    End Sub

    ''' <summary>
    ''' Fields are checked one at a time in this order, and the first empty one throws its own
    ''' message. The Boolean returned is whatever the DAL insert reports.
    ''' </summary>
    Public Shared Function InserirRegisto(Registo As Classes.Entidade) As Boolean
        If String.IsNullOrEmpty(Registo.Nome) Then Throw New Exception("Tem de preencher o nome.")
        If Registo.Morada Is Nothing OrElse Registo.Morada.Morada Is Nothing Then Throw New Exception("Tem de preencher a morada.")
        If String.IsNullOrEmpty(Registo.Morada.Morada.Contacto) Then Throw New Exception("Tem de preencher o contacto.")
        If String.IsNullOrEmpty(Registo.Morada.Morada.Telefone) Then Throw New Exception("Tem de preencher o telefone.")
        If String.IsNullOrEmpty(Registo.Morada.Morada.Morada1) Then Throw New Exception("Tem de preencher o morada.")
        If String.IsNullOrEmpty(Registo.Morada.Morada.Pais) Then Throw New Exception("Tem de preencher o país.")
        If String.IsNullOrEmpty(Registo.Morada.Morada.CodigoPostal) Then Throw New Exception("Tem de preencher o código postal.")
        If String.IsNullOrEmpty(Registo.Morada.Morada.Cidade) Then Throw New Exception("Tem de preencher o localidade.")
        If String.IsNullOrEmpty(Registo.Morada.Morada.Email) Then Throw New Exception("Tem de preencher o email.")
        If String.IsNullOrEmpty(Registo.NIF) Then Throw New Exception("Tem de preencher o NIF.")

        Dim IsVIP As Boolean = DAL.Entidades.GetInstance.InserirRegisto(Registo)
        Return IsVIP
    End Function

    Public Shared Function getListaSituacoes() As List(Of String)
        Return DAL.Entidades.GetInstance.getListaSituacoes()
    End Function

End Class

Public Class bllEnvialia
    Inherits bllBase

    ''' <summary>
    ''' Set only by Lista, and read by ListaCach to judge the list's age.
    ''' </summary>
    Private Shared ContasEnvialiaUltimaAtualizacao As DateTime
    Private Shared ContasEnvialia As List(Of Classes.ContaEnvialia) = Nothing

    ''' <summary>
    ''' Always queries the DAL and replaces the shared cache, so a call here also resets the
    ''' one-hour window for ListaCach.
    ''' </summary>
    Public Shared Function Lista() As List(Of Classes.ContaEnvialia)
        ContasEnvialia = DAL.Envialia.GetInstance.Lista()
        ContasEnvialiaUltimaAtualizacao = Now
        Return ContasEnvialia
    End Function
    Public Shared Function ListaCach() As List(Of Classes.ContaEnvialia)
        ' Reloads when nothing has been loaded yet or the last load is over an hour old. For
        ' example, a list loaded at 10:00 is reused at 10:59 and reloaded at 11:01. Every caller
        ' gets the same shared list instance.
        If ContasEnvialia Is Nothing OrElse Now > ContasEnvialiaUltimaAtualizacao.AddHours(1) Then ContasEnvialia = Lista()
        Return ContasEnvialia
    End Function
End Class

Public Class TalnoNix
    Inherits bllBase

    ''' <summary>
    ''' Same caching pattern as bllEnvialia: Lista sets this time, ListaCach compares it with Now.
    ''' </summary>
    Private Shared ContasTalnoNixUltimaAtualizacao As DateTime
    Private Shared ContasTalnoNix As List(Of Classes.ContaTalnoNix) = Nothing

    ''' <summary>
    ''' Reads one account straight from the DAL and neither reads nor fills the cached list.
    ''' </summary>
    Public Shared Function Ficha(Conta As String) As Classes.ContaTalnoNix
        Return DAL.TalnoNix.GetInstance.Ficha(Conta)
    End Function

    Public Shared Function Lista() As List(Of Classes.ContaTalnoNix)
        ContasTalnoNix = DAL.TalnoNix.GetInstance.Lista()
        ContasTalnoNixUltimaAtualizacao = Now
        Return ContasTalnoNix
    End Function
    Public Shared Function ListaCach() As List(Of Classes.ContaTalnoNix)
        ' Reloads when the list is empty or older than one hour, and otherwise returns the shared
        ' instance.
        If ContasTalnoNix Is Nothing OrElse Now > ContasTalnoNixUltimaAtualizacao.AddHours(1) Then ContasTalnoNix = Lista()
        Return ContasTalnoNix
    End Function
End Class

''' <summary>
''' Plain data holder with no behaviour. MontanteCOD is an Integer, so it holds only whole amounts.
''' </summary>
Public Class ListaEntregasCOD
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property NomeRemetente As String
    Public Property NomeDestinatario As String
    Public Property MontanteCOD As Integer
    Public Property TipoPagamento As String
End Class

Namespace Logistica
    ''' <summary>
    ''' Each member passes its argument to the DAL singleton and returns the result unchanged.
    ''' </summary>
    Public Class EntradasCaixa
        Inherits bllBase

        Public Shared Function getClientePackingListsEntradaCaixas(Cliente As String) As List(Of Classes.Logistica.PackingListCaixa)
            Return DAL.Logistica.EntradasCaixa.GetInstance().getClientePackingListsEntradaCaixas(Cliente)
        End Function

        Public Shared Function getClienteCaixasEntradaCaixas(PackingList As String) As List(Of Classes.Logistica.EntradaCaixa)
            Return DAL.Logistica.EntradasCaixa.GetInstance().getClienteCaixasEntradaCaixas(PackingList)
        End Function

        Public Shared Sub AbrirPackingList(PackingList As String)
            DAL.Logistica.EntradasCaixa.GetInstance.AbrirPackingList(PackingList)
        End Sub
    End Class

    ''' <summary>
    ''' Returns the DAL's file models for the given type with no filtering here.
    ''' </summary>
    Public Class ModelosLogisticas
        Inherits bllBase

        Public Shared Function getModelosEntradaCaixas(Tipo As Classes.Logistica.TiposModelosLogistica) As List(Of Classes.Logistica.LogisticaModeloFicheiro)
            Return DAL.Logistica.ModelosLogistica.GetInstance().getModelosEntradaCaixas(Tipo)
        End Function
    End Class

End Namespace
