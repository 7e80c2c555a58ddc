Imports Classes
Imports DAL
Imports System.Data.SqlTypes

Public Class bllUtilizadores
    Inherits bllBase

#Region "Atributos"

    ''' <summary>
    ''' The user bound to the current context, shared by every caller of this class. This class
    ''' never assigns it, but `EnviarPedirCotacao` reads its `Username` and `Email` and
    ''' `TemPermisssao` reads its `Permissoes`, so it must be set before either is used.
    ''' </summary>
    Public Shared UtilizadorAtual As clsUtilizadores
    ''' <summary>
    ''' One shared data-access reference. Each method overwrites it with
    ''' `dalUtilizadores.GetInstance` right before use, so no method relies on a value left by an
    ''' earlier call.
    ''' </summary>
    Private Shared adp_aux As dalUtilizadores

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Normalizes and checks an account record in place before `Inserir` and `Alterar` persist it.
    ''' Defaults are filled first, then rule checks throw on the first failure, so a rejected record
    ''' may already have been partly changed by the defaulting steps.
    ''' </summary>
    Private Shared Sub Validar(ByVal umUtilizador As clsUtilizadores)

        ' A zero international insurance discount means the related date has no meaning, so it is
        ' cleared rather than stored.
        If umUtilizador.Desconto_Seguro_Internacional = 0 Then
            umUtilizador.SeguroInternacionalData = Nothing
        End If
        If umUtilizador.Desconto_Seguro_Nacional = 0 Then
            umUtilizador.SeguroNacionalData = Nothing
        End If
        ' `Particular` is nullable. It must be explicitly true or false, because a missing value
        ' would leave the client type undecided.
        If Not umUtilizador.Particular.HasValue Then
            Throw New Exception("Tem de especificar se o cliente é empresarial ou particular.")
        End If
        ' Missing account identifiers fall back to the same fixed default value for both
        ' `UPS_Conta` and `ContaTerceiros`.
        If umUtilizador.UPS_Conta Is Nothing Then
            umUtilizador.UPS_Conta = "1A559W"
        End If
        ' Zero is read as "not chosen" for both payment modes. Carriage payment then defaults to 1
        ' and customs expense payment to 2.
        If umUtilizador.PagamentoPortes = 0 Then
            umUtilizador.PagamentoPortes = 1
        End If
        If umUtilizador.ContaTerceiros Is Nothing Then
            umUtilizador.ContaTerceiros = "1A559W"
        End If
        If umUtilizador.PagamentoDespesasAlfandegarias = 0 Then
            umUtilizador.PagamentoDespesasAlfandegarias = 2
        End If

        ' `DiasRecolha` may be Nothing, in which case no pickup schedule is checked. Otherwise
        ' every day's windows are validated and the first bad day aborts with its enum name in the
        ' message.
        If umUtilizador.DiasRecolha IsNot Nothing Then
            umUtilizador.DiasRecolha.ForEach(Sub(x)

                                                 ' The main window must not end before it starts. For
                                                 ' example, a day from 14:00 to 09:00 is rejected
                                                 ' here.
                                                 If x.DataInicial > x.DataFinal Then 'Dia
                                                     Throw New Exception(String.Format("{0}: Horário inválido", [Enum].GetName(GetType(eDiasRecolha), x.Dia)))
                                                 End If

                                                 ' `AndAlso` binds tighter than `OrElse`, so this
                                                 ' reads as (start set and end missing) or (start
                                                 ' missing and end set). The alternative window must
                                                 ' have both ends or neither.
                                                 If x.DataInicial2 IsNot Nothing AndAlso x.DataFinal2 Is Nothing OrElse x.DataInicial2 Is Nothing AndAlso x.DataFinal2 IsNot Nothing Then 'Dia 2
                                                     Throw New Exception(String.Format("{0}: Horário alternativo inválido", [Enum].GetName(GetType(eDiasRecolha), x.Dia)))
                                                 End If

                                                 ' With both ends present, the alternative window
                                                 ' must also be ordered start to end.
                                                 If x.DataInicial2 IsNot Nothing AndAlso x.DataFinal2 IsNot Nothing AndAlso x.DataInicial2 > x.DataFinal2 Then 'Dia 2
                                                     Throw New Exception(String.Format("{0}: Horário alternativo inválido", [Enum].GetName(GetType(eDiasRecolha), x.Dia)))
                                                 End If

                                                 ' The alternative window must begin at or after the
                                                 ' main window's end. With a main window of
                                                 ' 09:00–12:00, a second start of 11:00 falls inside
                                                 ' it and 08:00 falls before it, so both throw. A
                                                 ' start of 12:00 passes, because 12:00 < 12:00 is
                                                 ' false.
                                                 If x.DataInicial2 IsNot Nothing Then 'Dia 2
                                                     If (x.DataInicial2 >= x.DataInicial AndAlso x.DataInicial2 < x.DataFinal) OrElse (x.DataInicial2 < x.DataInicial) Then
                                                         Throw New Exception(String.Format("{0}: Horário alternativo inválido", [Enum].GetName(GetType(eDiasRecolha), x.Dia)))
                                                     End If
                                                 End If

                                             End Sub)
        End If

        ' A suspended account must carry a reason. Unsuspended accounts are not checked for one.
        If umUtilizador.ContaSuspensa AndAlso String.IsNullOrEmpty(umUtilizador.MotivoSuspensao) Then
            Throw New Exception("Tem de especificar o motivo da suspensão.")
        End If

        ' The packing-list email template and recipient list must be given together. This check
        ' and the next reject each half supplied without the other.
        If String.IsNullOrEmpty(umUtilizador.LogisticaModeloEmailValidacaoPackingList) AndAlso Not String.IsNullOrEmpty(umUtilizador.EmailsValidacaoPackingList) Then
            Throw New Exception("Tem de especificar o modelo para o envio de mail de validação de PackingList.")
        End If

        If Not String.IsNullOrEmpty(umUtilizador.LogisticaModeloEmailValidacaoPackingList) AndAlso String.IsNullOrEmpty(umUtilizador.EmailsValidacaoPackingList) Then
            Throw New Exception("Tem de especificar os email para o envio da validação de PackingList.")
        End If

    End Sub

    ''' <summary>
    ''' Forwards an email log entry, with client, recipients, services, operator and document id,
    ''' straight to the data layer with no checks.
    ''' </summary>
    Public Shared Sub InserirLog(ByVal Cliente As String, ByVal Emails As String, ByVal Servicos As String, ByVal Operador As String, ByVal ID_Documento As Guid)
        adp_aux = dalUtilizadores.GetInstance
        adp_aux.InserirLog(Cliente, Emails, Servicos, Operador, ID_Documento)
    End Sub

    ''' <summary>
    ''' Stores a history record holding the sent document's binary content as `SqlBinary` alongside
    ''' the email metadata.
    ''' </summary>
    Public Shared Sub InserirHistoricoTabelasEmail(ByVal ID As Guid, ByVal Documento As SqlBinary, ByVal Operador As String, ByVal Cliente As String, ByVal Emails As String, ByVal Servicos As String)
        adp_aux = dalUtilizadores.GetInstance
        adp_aux.InserirHistoricoTabelasEmail(ID, Documento, Operador, Cliente, Emails, Servicos)
    End Sub


    ''' <summary>
    ''' Validation runs first and may alter the record (defaults, cleared dates) before it is
    ''' written. An exception from `Validar` stops the insert.
    ''' </summary>
    Public Shared Sub Inserir(ByVal umUtilizador As clsUtilizadores)
        Validar(umUtilizador)
        adp_aux = dalUtilizadores.GetInstance
        adp_aux.Inserir(umUtilizador)
    End Sub

    ''' <summary>
    ''' Deletes by username with no validation at this layer.
    ''' </summary>
    Public Shared Sub Eliminar(ByVal Username As String)
        adp_aux = dalUtilizadores.GetInstance
        adp_aux.Eliminar(Username)
    End Sub

    ''' <summary>
    ''' Same validate-then-persist order as `Inserir`, with the operator passed through for the data
    ''' layer to record.
    ''' </summary>
    Public Shared Sub Alterar(ByVal umUtilizador As clsUtilizadores, ByVal Operador As String)
        Validar(umUtilizador)
        adp_aux = dalUtilizadores.GetInstance
        adp_aux.Alterar(umUtilizador, Operador)
    End Sub

    Public Shared Function Lista() As List(Of clsUtilizadores)
        adp_aux = dalUtilizadores.GetInstance
        Return adp_aux.Lista()
    End Function

    Public Shared Function Lista_Volumetria(ByVal Empresa As String) As List(Of clsVolumetriaServico)
        adp_aux = dalUtilizadores.GetInstance
        Return adp_aux.ListaVolumetria(Empresa)
    End Function

    Public Shared Function Ficha(ByVal Username As String) As clsUtilizadores
        adp_aux = dalUtilizadores.GetInstance
        Return adp_aux.Ficha(Username)
    End Function

    ''' <summary>
    ''' Arguments are checked in order: old password, new password, then user code. The first empty
    ''' one throws before any data access.
    ''' </summary>
    Public Shared Function Alterar_Password(ByVal Utilizador As String, ByVal Password_Antiga As String, ByVal Password_Nova As String) As Boolean

        If String.IsNullOrEmpty(Password_Antiga) Then
            Throw New Exception("Tem de especificar a password antiga!")
        End If

        If String.IsNullOrEmpty(Password_Nova) Then
            Throw New Exception("Tem de especificar a nova password!")
        End If

        If String.IsNullOrEmpty(Utilizador) Then
            Throw New Exception("Tem de especificar o código de utilizador!")
        End If

        ' A positive result from the data layer maps to True. Zero or a negative number, which
        ' would include a wrong old password if the data layer reports it that way, maps to False.
        If dalUtilizadores.GetInstance.Alterar_Password(Utilizador, Password_Antiga, Password_Nova) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Unlike `Alterar_Password`, this performs no empty checks and needs no old password. Success
    ''' is any positive result from the data layer.
    ''' </summary>
    Public Shared Function Reset_Password(ByVal Utilizador As String, ByVal Password_Nova As String) As Boolean
        adp_aux = dalUtilizadores.GetInstance

        If adp_aux.Reset_Password(Utilizador, Password_Nova) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function Login(ByVal Utilizador As String, ByVal Password As String, Optional ByVal Aplicacao As String = "Sistema", Optional ByVal Versao As String = "1.0.0.0") As clsUtilizadores
        Return dalUtilizadores.GetInstance.Login(Utilizador, Password, Aplicacao, Versao)
    End Function

    ''' <summary>
    ''' Same login as `Login`, but on success it clears the carrier credentials, agency, discount
    ''' fields and billing account before returning. A failed login returns Nothing untouched.
    ''' </summary>
    Public Shared Function LoginExterno(ByVal Utilizador As String, ByVal Password As String, Optional ByVal Aplicacao As String = "Sistema", Optional ByVal Versao As String = "1.0.0.0") As clsUtilizadores
        adp_aux = dalUtilizadores.GetInstance
        Dim umClienteLogin As clsUtilizadores = adp_aux.Login(Utilizador, Password, Aplicacao, Versao)
        If umClienteLogin IsNot Nothing Then 'limpar as contas
            umClienteLogin.UPS_Conta = Nothing
            umClienteLogin.UPS_Pass = Nothing
            umClienteLogin.UPS_User = Nothing
            umClienteLogin.AgenciaEnvialia = Nothing
            umClienteLogin.Desconto_Taxa_Combustivel = Nothing
            umClienteLogin.Desconto_Contra_Reembolso_Nacional = Nothing
            umClienteLogin.Desconto_Contra_Reembolso_Internacional = Nothing
            umClienteLogin.Desconto_Seguro_Nacional = Nothing
            umClienteLogin.Desconto_Seguro_Internacional = Nothing
            umClienteLogin.Conta_Faturacao = Nothing
        End If
        Return umClienteLogin
    End Function

    ''' <summary>
    ''' Identical clearing to `LoginExterno`, applied to the result of the data layer's
    ''' `LoginMassivo` call instead of `Login`.
    ''' </summary>
    Public Shared Function LoginExternoMassivo(ByVal Utilizador As String, ByVal Password As String, Optional ByVal Aplicacao As String = "Sistema", Optional ByVal Versao As String = "1.0.0.0") As clsUtilizadores
        adp_aux = dalUtilizadores.GetInstance
        Dim umClienteLogin As clsUtilizadores = adp_aux.LoginMassivo(Utilizador, Password, Aplicacao, Versao)
        If umClienteLogin IsNot Nothing Then 'limpar as contas
            umClienteLogin.UPS_Conta = Nothing
            umClienteLogin.UPS_Pass = Nothing
            umClienteLogin.UPS_User = Nothing
            umClienteLogin.AgenciaEnvialia = Nothing
            umClienteLogin.Desconto_Taxa_Combustivel = Nothing
            umClienteLogin.Desconto_Contra_Reembolso_Nacional = Nothing
            umClienteLogin.Desconto_Contra_Reembolso_Internacional = Nothing
            umClienteLogin.Desconto_Seguro_Nacional = Nothing
            umClienteLogin.Desconto_Seguro_Internacional = Nothing
            umClienteLogin.Conta_Faturacao = Nothing
        End If
        Return umClienteLogin
    End Function

    ''' <summary>
    ''' Encodes the password as UTF-16 (`UnicodeEncoding`), hashes the bytes with SHA1 and returns
    ''' them as hyphen-separated uppercase hex pairs. A 20-byte SHA1 digest gives 20 pairs plus 19
    ''' hyphens, so 59 characters.
    ''' </summary>
    Public Shared Function PasswordHash(ByVal password As String) As String
        Dim Encoding As System.Text.UnicodeEncoding = New System.Text.UnicodeEncoding()
        Dim bytes() As Byte = Encoding.GetBytes(password)

        ' The hasher is typed as Object, so `ComputeHash` and the `ToString(hash)` overload are
        ' resolved through late binding at run time.
        Dim sha1 As Object = System.Security.Cryptography.CryptoConfig.CreateFromName("SHA1")
        Dim hash As Object = sha1.ComputeHash(bytes)

        Return System.BitConverter.ToString(hash)
    End Function

    Public Shared Function Pesquisa_Nome(ByVal Username As String) As clsSimples
        adp_aux = dalUtilizadores.GetInstance
        Return adp_aux.Pesquisa_Nome(Username)
    End Function

    Public Shared Function Pesquisa_Nome_Conta_Faturacao(ByVal Conta_Faturacao As String) As clsSimples
        adp_aux = dalUtilizadores.GetInstance
        Return adp_aux.Pesquisa_Nome_Conta_Faturacao(Conta_Faturacao)
    End Function

    ''' <summary>
    ''' Returns the full record as opposed to `Ficha`. `DuplicarConta` relies on it to copy every
    ''' field of the source account.
    ''' </summary>
    Public Shared Function FichaCompleta(ByVal Username As String) As clsUtilizadores
        adp_aux = dalUtilizadores.GetInstance
        Return adp_aux.FichaCompleta(Username)
    End Function

    ''' <summary>
    ''' The data layer creates the registration and returns the generated password. That password is
    ''' then emailed with the code, so the email step runs only after registration has succeeded.
    ''' </summary>
    Public Shared Sub RegistarPedidoCliente(ByVal IDRegisto As String, ByVal codigo As String, ByVal email As String, ByVal Filial As String, ByVal Nome As String, ByVal Operador As String)

        adp_aux = dalUtilizadores.GetInstance
        Dim password As String = adp_aux.RegistarPedidoCliente(IDRegisto, codigo, Filial)


        Enviar_Email(codigo, password, email, Nome, Operador)

    End Sub

    ''' <summary>
    ''' Builds an HTML body with `&lt;br /&gt;` line breaks containing the client name, code and
    ''' password, then sends it to the single given address.
    ''' </summary>
    Private Shared Sub Enviar_Email(ByVal codigo As String, ByVal password As String, ByVal email As String, ByVal Nome As String, ByVal Operador As String)
        Try
            Dim Texto As String = ""

            Texto += "Estimado Cliente " & Nome & "<br />"
            Texto += "<br />"
            Texto += "Bem vindo ao Grupo Exemplo,<br />"
            Texto += "<br />"
            Texto += "Endereçamos desde já o nosso agradecimento pela oportunidade de parceria estabelecida.<br />"
            Texto += "<br />"
            Texto += "Em seguida passamos a apresentar os códigos de acesso à nossa plataforma WEB , www.exemplo.example onde poderá criar as suas expedições, bem como acompanhar o estado das suas mercadorias.<br />"
            Texto += "<br />"
            Texto += "Para aceder á sua área reservada , terá de introduzir o seu código de identificação do utilizador e password: <br />"
            Texto += "<br />"
            Texto += "	Código: " & codigo & "<br />"
            Texto += "	Password: " & password & "<br />"
            Texto += "<br />"
            Texto += "Aproveitamos também para a apresentar os contatos gerais de forma a vos auxiliar nas expedições:<br />"
            Texto += "<br />"
            Texto += "Email : geral@exemplo.example<br />"
            Texto += "Telefone : 200 000 000<br />"
            Texto += "<br />"
            Texto += "Para informações de outros departamentos por favor consulte o nosso site www.exemplo.example <br />"
            Texto += "<br />"
            Texto += "Obrigada e usufrua dos serviços Exemplo<br />"
            Texto += "<br />"
            Texto += "Maria Silva<br />"
            Texto += "(Presidente Administrativa do Grupo Exemplo)<br />"

            Dim umEmail As Email = New Email
            umEmail.Assunto = "Confirmação de Registo"
            umEmail.Texto = Texto
            umEmail.Operador = Operador
            umEmail.ToList = New List(Of String)
            umEmail.ToList.Add(email)


            Emails.Enviar(umEmail)

        Catch ex As Exception
            Throw New Exception("Ocorreu um erro ao enviar o email é necessário informar o cliente, o seu código é: " & codigo & " e a password é " & password & "." & vbCrLf & ex.Message)
        End Try
    End Sub

    Public Shared Function ListaClientesFilia(ByVal Filial As String) As List(Of String)
        Return dalUtilizadores.GetInstance.ListaClientesFilia(Filial)
    End Function

    Public Shared Function getHistoricoCartasPorte(ByVal Cliente As String, ByVal DataInicial As DateTime, ByVal DataFinal As DateTime) As DataTable
        Return dalUtilizadores.GetInstance.getHistoricoCartasPorte(Cliente, DataInicial, DataFinal)
    End Function

    Public Shared Function getHistoricoCartasPorte2(ByVal Cliente As String, ByVal DataInicial As DateTime, ByVal DataFinal As DateTime) As List(Of CartaPorteHistorico)
        Return dalUtilizadores.GetInstance.getHistoricoCartasPorte2(Cliente, DataInicial, DataFinal)
    End Function

    Public Shared Function verSeAcessoNegadoCE(ByVal Utilizador As String) As Boolean
        Return dalUtilizadores.GetInstance.verSeAcessoNegadoCE(Utilizador)
    End Function

    Public Shared Function getTermosAtivos(ByVal Cliente As String) As Termo
        Return dalUtilizadores.GetInstance.getTermosAtivos(Cliente)
    End Function

    Public Shared Function ValidarTermosAlertasAtivosClienteAceites(ByVal Cliente As String) As Object
        Return dalUtilizadores.GetInstance.ValidarTermosAlertasAtivosClienteAceites(Cliente)
    End Function

    Public Shared Sub AceitarTermos(ByVal Cliente As String)
        dalUtilizadores.GetInstance.AceitarTermos(Cliente)
    End Sub

    Public Shared Function getCarregarAvisoExtendAreaUtilizador(ByVal Codigo_Postal As String, ByVal PaisOrigem As String, ByVal Localidade As String) As List(Of String)
        Return dalUtilizadores.GetInstance.getCarregarAvisoExtendAreaUtilizador(Codigo_Postal, PaisOrigem, Localidade)
    End Function

    ''' <summary>
    ''' Required contact fields are checked in a fixed order and the first empty one throws. The
    ''' data layer's own `ValidarFicha` runs only after all of them are present.
    ''' </summary>
    Public Shared Sub ValidarFicha(ByVal Ficha As clsUtilizadores)

        If String.IsNullOrEmpty(Ficha.Nome) Then
            Throw New Exception("Tem de preencher o nome.")
        End If

        If String.IsNullOrEmpty(Ficha.Contacto) Then
            Throw New Exception("Tem de preencher o contacto.")
        End If

        If String.IsNullOrEmpty(Ficha.Telefone) Then
            Throw New Exception("Tem de preencher o telefone.")
        End If

        If String.IsNullOrEmpty(Ficha.Morada) Then
            Throw New Exception("Tem de preencher o morada.")
        End If

        If String.IsNullOrEmpty(Ficha.Pais) Then
            Throw New Exception("Tem de preencher o país.")
        End If

        If String.IsNullOrEmpty(Ficha.Codigo_Postal) Then
            Throw New Exception("Tem de preencher o código postal.")
        End If

        If String.IsNullOrEmpty(Ficha.Localidade) Then
            Throw New Exception("Tem de preencher o localidade.")
        End If

        If String.IsNullOrEmpty(Ficha.Email) Then
            Throw New Exception("Tem de preencher o email.")
        End If

        dalUtilizadores.GetInstance.ValidarFicha(Ficha)
    End Sub

    ''' <summary>
    ''' Loads the full source account, renames it to the destination username and inserts it through
    ''' `Inserir`, so `Validar` also applies defaults to the copy. If `FichaCompleta` returns
    ''' Nothing, setting `Username` throws a `NullReferenceException`.
    ''' </summary>
    Public Shared Function DuplicarConta(ByVal Origem As String, ByVal Destino As String, ByVal copiaAgenda As Boolean) As clsUtilizadores
        Dim umUtilizador As clsUtilizadores = FichaCompleta(Origem)
        umUtilizador.Username = Destino

        Inserir(umUtilizador)

        ' The agenda is copied only after the insert has succeeded. If `Inserir` throws, no agenda
        ' rows are copied.
        If copiaAgenda Then
            CopiarAgenda(Origem, Destino)
        End If

        Return umUtilizador
    End Function

    Public Shared Sub CopiarAgenda(ByVal Origem As String, ByVal Destino As String)
        dalUtilizadores.GetInstance.CopiarAgenda(Origem, Destino)
    End Sub

    Public Shared Function getFaturacaoConsolidadeUsers() As List(Of String)
        Return dalUtilizadores.GetInstance.getFaturacaoConsolidadeUsers
    End Function


    Public Shared Function ListaSimplesCargo(ByVal Cargo As String, ByVal Filial As String) As List(Of clsSimples)
        Return dalUtilizadores.GetInstance.ListaSimplesCargo(Cargo, Filial)

    End Function

    Public Shared Function ListaSimplesCargo2(ByVal Cargo As String, ByVal Filial As String) As List(Of clsUtilizadores)
        Return dalUtilizadores.GetInstance.ListaSimplesCargo2(Cargo, Filial)

    End Function

    Public Shared Function ListaSimplesCargo_Todos(ByVal Cargo As String, ByVal Filial As String) As List(Of clsUtilizadores)

        Dim lista As List(Of clsUtilizadores) = ListaSimplesCargo2(Cargo, Filial)

        If lista IsNot Nothing Then
            lista.Insert(0, New clsUtilizadores() With {.Username = "", .Nome = "Todos"})
        End If

        Return lista
    End Function

    Public Shared Function FichaTermosEAlertas(ByVal Codigo As String) As clsUtilizadores
        Return dalUtilizadores.GetInstance.FichaTermosEAlertas(Codigo)
    End Function

    Public Shared Function getTabelas(ByVal Codigo As String) As List(Of ClienteServicoPrecos)
        Return dalUtilizadores.GetInstance.getTabelas(Codigo)
    End Function

    Public Shared Function getTabelasInativas(ByVal Codigo As String) As List(Of ClienteServicoPrecos)
        Return dalUtilizadores.GetInstance.getTabelasInativas(Codigo)
    End Function

    Public Shared Function getTabelaHistorico() As Object
        Return dalUtilizadores.GetInstance.getTabelaHistorico
    End Function

    Public Shared Function TemTabelaPrecos(ByVal Codigo As String, ByVal Servico As String) As Object
        Return dalUtilizadores.GetInstance.TemTabelaPrecos(Codigo, Servico)
    End Function

    ''' <summary>
    ''' Looks up a single additional cost for a client, service and cost name, and returns it as
    ''' `clsCustosAdicionais`.
    ''' </summary>
    Public Shared Function ValorCustoAdicional(ByVal Codigo As String, ByVal Servico As String, ByVal CustoAdicional As String) As clsCustosAdicionais
        adp_aux = dalUtilizadores.GetInstance

        Return adp_aux.ValorCustoAdicional(Codigo, Servico, CustoAdicional)
    End Function

    ''' <summary>
    ''' Removes one service's price tables for the client. `EliminarTabelasTodas` below removes them
    ''' for every service.
    ''' </summary>
    Public Shared Sub EliminarTabelas(ByVal Codigo As String, ByVal Servico As String, ByVal Operador As String)
        dalUtilizadores.GetInstance.EliminarTabelas(Codigo, Servico, Operador)
    End Sub

    Public Shared Sub EliminarTabelasTodas(ByVal Codigo As String, ByVal Operador As String)
        dalUtilizadores.GetInstance.EliminarTabelasTodas(Codigo, Operador)
    End Sub

    Public Shared Function getAlertaAtivo(ByVal Cliente As String) As Alerta
        Return dalUtilizadores.GetInstance.getAlertaAtivo(Cliente)
    End Function

    Public Shared Sub AceitarAlerta(ByVal Cliente As String)
        dalUtilizadores.GetInstance.AceitarAlerta(Cliente)
    End Sub

    Public Shared Sub GravarNotas(ByVal Codigo As String, ByVal Notas As String, ByVal Operador As String)
        dalUtilizadores.GetInstance.GravarNotas(Codigo, Notas, Operador)
    End Sub

    Public Shared Sub AlterarUtilizadorHoraLimiteRecolha(ByVal Utilizador As String, ByVal HoraLimiteRecolha As DateTime, ByVal Operador As String)
        dalUtilizadores.GetInstance.AlterarUtilizadorHoraLimiteRecolha(Utilizador, HoraLimiteRecolha, Operador)
    End Sub

    Public Shared Function listaClientesSimples() As List(Of clsSimples)
        Return dalUtilizadores.GetInstance.listaClientesSimples()
    End Function

    Public Shared Function PesquisaClientesNome(ByVal nome As String) As List(Of clsSimples)
        Return dalUtilizadores.GetInstance.PesquisaClientesNome(nome)
    End Function

    ''' <summary>
    ''' The quotation values are computed in the data layer. `EnviarPedirCotacao` then takes the
    ''' request together with these results to build the email.
    ''' </summary>
    Public Shared Function PedirCotacao(ByVal umPedido As PedidoCotacao) As List(Of CotacaoValor)
        Return dalUtilizadores.GetInstance.PedirCotacao(umPedido)
    End Function

    ''' <summary>
    ''' The target email, the request and the quote list are each required, checked in that order.
    ''' An empty quote list passes and yields a quote table with headers only.
    ''' </summary>
    Public Shared Sub EnviarPedirCotacao(ByVal umPedido As PedidoCotacao, ByVal Cotacoes As List(Of CotacaoValor), ByVal Email As String)
        If String.IsNullOrEmpty(Email) Then
            Throw New Exception("Tem de indicar o email para onde de ser enviada a cotação.")
        End If
        If umPedido Is Nothing Then
            Throw New Exception("Tem de indicar os dados do pedido de cotação.")
        End If
        If Cotacoes Is Nothing Then
            Throw New Exception("Tem de indicar os valores da cotação.")
        End If

        ' The sender context comes from `UtilizadorAtual`: its username is the operator, and its
        ' email is both the reply-to address and a CC. A Nothing current user makes these lines
        ' throw.
        Dim umEmail As New Email
        umEmail.Operador = UtilizadorAtual.Username
        umEmail.ReplyTo = UtilizadorAtual.Email
        umEmail.ToList = New List(Of String) From {Email}
        umEmail.CCList = New List(Of String) From {UtilizadorAtual.Email}
        umEmail.Assunto = "Pedido de Cotação"
        Dim strBuilder As New Text.StringBuilder

        ' The body is HTML with an inline style block that gives all tables, cells and captions a
        ' solid border, collapsed borders and a fixed 700px width.
        strBuilder.AppendLine("<style>")
        strBuilder.AppendLine("table, td, th, caption {")
        strBuilder.AppendLine("  border: 1px solid black;")
        strBuilder.AppendLine("}")
        strBuilder.AppendLine("")
        strBuilder.AppendLine("table {")
        strBuilder.AppendLine("  border-collapse: collapse;")
        strBuilder.AppendLine("  width: 700px;")
        strBuilder.AppendLine("  margin-top:20px")
        strBuilder.AppendLine("}")
        strBuilder.AppendLine("")
        strBuilder.AppendLine("</style>")

        strBuilder.AppendLine("<table>")
        strBuilder.AppendLine("    <caption><strong>Origem/Destino</strong></caption>")
        strBuilder.AppendLine("    <thead>")
        strBuilder.AppendLine("        <tr>")
        strBuilder.AppendLine("            <th></th>")
        strBuilder.AppendLine("            <th>País</th>")
        strBuilder.AppendLine("            <th>Código Postal</th>")
        strBuilder.AppendLine("            <th>Localidade</th>")
        strBuilder.AppendLine("        </tr>")
        strBuilder.AppendLine("    </thead>")
        strBuilder.AppendLine("    <tbody>")
        strBuilder.AppendLine("        <tr>")
        strBuilder.AppendLine("            <td>")
        strBuilder.AppendLine("                <strong>Origem</strong>")
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("            <td>" & umPedido.PaisOrigemNome)
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("            <td>" & umPedido.CodigoPostalOrigem)
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("            <td>" & umPedido.LocalidadeOrigem)
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("        </tr>")
        strBuilder.AppendLine("        <tr>")
        strBuilder.AppendLine("            <td>")
        strBuilder.AppendLine("                <strong>Destino</strong>")
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("            <td>" & umPedido.PaisDestinoNome)
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("            <td>" & umPedido.CodigoPostalDestino)
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("            <td>" & umPedido.LocalidadeDestino)
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("        </tr>")
        strBuilder.AppendLine("    </tbody>")
        strBuilder.AppendLine("</table>")
        strBuilder.AppendLine("")
        strBuilder.AppendLine("<table>")
        strBuilder.AppendLine("    <caption><strong>Opções Pedidas</strong></caption>")
        strBuilder.AppendLine("    <tbody>")
        strBuilder.AppendLine("        <tr>")
        strBuilder.AppendLine("            <td>")
        strBuilder.AppendLine("                <strong>Tipo de Volume</strong>")
        strBuilder.AppendLine("            </td>")
        ' The options table always shows the package type. Each option row below it appears only
        ' when its flag on the request is set.
        strBuilder.AppendLine("            <td style=""width:  50%"">" & umPedido.TipoPacoteNome & "")
        strBuilder.AppendLine("            </td>")
        strBuilder.AppendLine("        </tr>")
        ' The COD and insurance rows also show their amounts with a euro sign. The later flags
        ' (signed return, private delivery, Saturday pickup and Saturday delivery) produce a
        ' single two-column label row.
        If umPedido.COD Then
            strBuilder.AppendLine("        <tr>")
            strBuilder.AppendLine("            <td>")
            strBuilder.AppendLine("                <strong>Cobrança</strong>")
            strBuilder.AppendLine("            </td>")
            strBuilder.AppendLine("            <td>" & umPedido.CODValor & "€")
            strBuilder.AppendLine("            </td>")
            strBuilder.AppendLine("        </tr>")
        End If
        If umPedido.Seguro Then
            strBuilder.AppendLine("        <tr>")
            strBuilder.AppendLine("            <td>")
            strBuilder.AppendLine("                <strong>Seguro</strong>")
            strBuilder.AppendLine("            </td>")
            strBuilder.AppendLine("            <td>" & umPedido.SeguroValor & "€")
            strBuilder.AppendLine("            </td>")
            strBuilder.AppendLine("        </tr>")
        End If
        If umPedido.DAC Then
            strBuilder.AppendLine("        <tr>")
            strBuilder.AppendLine("            <td colspan=""2"">")
            strBuilder.AppendLine("                <strong>Retorno de Documento assinado</strong>")
            strBuilder.AppendLine("            </td>")
            strBuilder.AppendLine("        </tr>")
        End If
        If umPedido.EntregaParticulares Then
            strBuilder.AppendLine("        <tr>")
            strBuilder.AppendLine("            <td colspan=""2"">")
            strBuilder.AppendLine("                <strong>Entrega em Particulares</strong>")
            strBuilder.AppendLine("            </td>")
            strBuilder.AppendLine("        </tr>")
        End If
        If umPedido.SaidaSabado Then
            strBuilder.AppendLine("        <tr>")
            strBuilder.AppendLine("            <td colspan=""2"">")
            strBuilder.AppendLine("                <strong>Saída ao Sábado</strong>")
            strBuilder.AppendLine("            </td>")
            strBuilder.AppendLine("        </tr>")
        End If
        If umPedido.EntregaSabado Then
            strBuilder.AppendLine("         <tr>")
            strBuilder.AppendLine("            <td colspan=""2"">")
            strBuilder.AppendLine("                <strong>Entrega ao Sábado</strong>")
            strBuilder.AppendLine("            </td>")
            strBuilder.AppendLine("        </tr>")
        End If
        strBuilder.AppendLine("    </tbody>")
        strBuilder.AppendLine("</table>")
        strBuilder.AppendLine("")
        strBuilder.AppendLine("<table>")
        strBuilder.AppendLine("    <caption><strong>Mercadoria</strong></caption>")
        strBuilder.AppendLine("    <thead>")
        strBuilder.AppendLine("        <tr>")
        strBuilder.AppendLine("            <th>N.º Vol.</th>")
        strBuilder.AppendLine("            <th>Peso/Vol.(kg)</th>")
        strBuilder.AppendLine("            <th>Peso T.(kg)</th>")
        strBuilder.AppendLine("            <th>Comp./Vol.(cm)</th>")
        strBuilder.AppendLine("            <th>Larg./Vol.(cm)</th>")
        strBuilder.AppendLine("            <th>Alt./Vol.(cm)</th>")
        strBuilder.AppendLine("        </tr>")
        strBuilder.AppendLine("    </thead>")
        strBuilder.AppendLine("    <tbody>")
        strBuilder.AppendLine("        <tr>")
        ' Total weight is per-volume weight times volume count, formatted with two decimals. For
        ' example, 2.5 kg × 4 volumes shows "10.00". `ToString("0.00")` uses the current culture's
        ' decimal separator.
        strBuilder.AppendLine("            <td>" & umPedido.Volumes & "</td>")
        strBuilder.AppendLine("            <td>" & umPedido.Peso.ToString("0.00") & "</td>")
        strBuilder.AppendLine("            <td>" & (umPedido.Peso * umPedido.Volumes).ToString("0.00") & "</td>")
        strBuilder.AppendLine("            <td>" & umPedido.Comprimento & "</td>")
        strBuilder.AppendLine("            <td>" & umPedido.Largura & "</td>")
        strBuilder.AppendLine("            <td>" & umPedido.Altura & "</td>")
        strBuilder.AppendLine("        </tr>")
        strBuilder.AppendLine("    </tbody>")
        strBuilder.AppendLine("</table>")
        strBuilder.AppendLine("")
        strBuilder.AppendLine("")
        strBuilder.AppendLine("<table>")
        strBuilder.AppendLine("    <caption><strong>Cotação</strong></caption>")
        strBuilder.AppendLine("    <thead>")
        strBuilder.AppendLine("        <tr>")
        strBuilder.AppendLine("            <th></th>")
        strBuilder.AppendLine("            <th>Serviço</th>")
        strBuilder.AppendLine("            <th>M.F.</th>")
        strBuilder.AppendLine("            <th>Valor Frete</th>")
        strBuilder.AppendLine("            <th>Taxa Comb.</th>")
        strBuilder.AppendLine("            <th>V.F. + Taxa</th>")
        strBuilder.AppendLine("            <th>V. Total</th>")
        strBuilder.AppendLine("            <th>Erros</th>")
        strBuilder.AppendLine("        </tr>")
        strBuilder.AppendLine("    </thead>")
        strBuilder.AppendLine("    <tbody>")
        ' Each quote becomes one row of eight header-styled cells, matching the eight columns
        ' declared above.
        For Each umaCotacao As CotacaoValor In Cotacoes
            strBuilder.AppendLine("        <tr>")
            strBuilder.AppendLine("            <th>" & umaCotacao.TabelaGeral & "</th>")
            strBuilder.AppendLine("            <th>" & umaCotacao.Servico & "</th>")
            strBuilder.AppendLine("            <th>" & umaCotacao.ModoFaturacao & "</th>")
            strBuilder.AppendLine("            <th>" & umaCotacao.Valor & "</th>")
            strBuilder.AppendLine("            <th>" & umaCotacao.TaxaCombustivel & "</th>")
            strBuilder.AppendLine("            <th>" & umaCotacao.ValorFinal & "</th>")
            strBuilder.AppendLine("            <th>" & umaCotacao.ValorTotal & "</th>")
            strBuilder.AppendLine("            <th>" & umaCotacao.Erros & "</th>")
            strBuilder.AppendLine("        </tr>")
            ' Extras are rendered only when the list exists and is non-empty, as a nested table
            ' inside one cell that spans all eight columns. Each extra shows its description and
            ' final value with a euro sign.
            If umaCotacao.Extras IsNot Nothing AndAlso umaCotacao.Extras.Count > 0 Then
                strBuilder.AppendLine("        <tr>")
                strBuilder.AppendLine("            <th colspan=""8"" style=""text-align: center"">")
                strBuilder.AppendLine("                <table style=""margin-top: 0px"">")
                strBuilder.AppendLine("                    <caption>Custos Adiconais</caption>")
                strBuilder.AppendLine("                    <thead>")
                strBuilder.AppendLine("                        <tr>")
                strBuilder.AppendLine("                            <th>")
                strBuilder.AppendLine("                                Custo")
                strBuilder.AppendLine("                            </th>")
                strBuilder.AppendLine("                            <th>")
                strBuilder.AppendLine("                                Valor")
                strBuilder.AppendLine("                            </th>")
                strBuilder.AppendLine("                        </tr>")
                strBuilder.AppendLine("                    </thead>")
                strBuilder.AppendLine("                    <tbody>")
                For Each umExtra As CotacaoValorCustoExtra In umaCotacao.Extras
                    strBuilder.AppendLine("                        <tr>")
                    strBuilder.AppendLine("                            <td>")
                    strBuilder.AppendLine("                                " & umExtra.Descricao)
                    strBuilder.AppendLine("                            </td>")
                    strBuilder.AppendLine("                            <td>")
                    strBuilder.AppendLine("                                " & umExtra.ValorFinal & "€")
                    strBuilder.AppendLine("                            </td>")
                    strBuilder.AppendLine("                        </tr>")
                Next
                strBuilder.AppendLine("                    </tbody>")
                strBuilder.AppendLine("                </table>")
                strBuilder.AppendLine("            </th>")
                strBuilder.AppendLine("        </tr>")

            End If
        Next
        strBuilder.AppendLine("    </tbody>")
        strBuilder.AppendLine("</table>")
        ' The two footnotes are always appended, whether or not any quote or extra was listed.
        strBuilder.AppendLine("<div>* Valor calculado à tabela geral.</div>")
        strBuilder.AppendLine("<div>** Aos valores apresentados acresce o IVA à taxa em vigor.</div>")

        umEmail.Texto = strBuilder.ToString

        Emails.Enviar(umEmail)

    End Sub

    Public Shared Function getTermosEAlertaAtivos(ByVal Cliente As String) As List(Of TermoEAlerta)
        Return dalUtilizadores.GetInstance.getTermosEAlertaAtivos(Cliente)
    End Function

    Public Shared Sub AceitarTermoEAlerta(ByVal Cliente As String, ByVal Versao As String, ByVal Confirmado As String)
        dalUtilizadores.GetInstance.AceitarTermoEAlerta(Cliente, Versao, Confirmado)
    End Sub

    ''' <summary>
    ''' Builds the acceptance document through the report generator rather than the data layer, and
    ''' returns it as `EtiquetaPDFReturn`.
    ''' </summary>
    Public Shared Function GerarAceitacaoTermosEAlertas(ByVal umRegisto As UtilizadorTermoEAlerta) As EtiquetaPDFReturn
        Return TransReports.Gerar.GerarAceitacaoTermosEAlertas(umRegisto)
    End Function

    ''' <summary>
    ''' Forwards to the data layer's `RegistoResposta`, whose name differs from this wrapper's.
    ''' </summary>
    Public Shared Sub RegistarResposta(ByVal Cliente As String, ByVal Resposta As String)
        dalUtilizadores.GetInstance.RegistoResposta(Cliente, Resposta)
    End Sub

    Public Shared Function GetSeClienteResposta(ByVal Cliente As String) As List(Of RespostaInquerito)
        Return dalUtilizadores.GetInstance.GetSeClienteResposta(Cliente)
    End Function

    Public Shared Function getHistoricoRecolhas(ByVal Cliente As String, ByVal DataInicial As DateTime, ByVal DataFinal As DateTime) As DataTable
        Return dalUtilizadores.GetInstance.getHistoricoRecolhas(Cliente, DataInicial, DataFinal)
    End Function

    Public Shared Function getPermissoesSistema() As List(Of PermissaoSistema)
        Return dalUtilizadores.GetInstance.getPermissoesSistema
    End Function

    ''' <summary>
    ''' Returns True only when a current user exists, has a permission list, and at least one
    ''' entry's `Permissao` equals the given value. Every other case returns False.
    ''' </summary>
    Public Shared Function TemPermisssao(ByVal Permissao As Integer) As Boolean
        If String.IsNullOrEmpty(Permissao) Then
            Return False
        End If
        If UtilizadorAtual IsNot Nothing AndAlso UtilizadorAtual.Permissoes IsNot Nothing AndAlso UtilizadorAtual.Permissoes.Where(Function(x) x.Permissao = Permissao).FirstOrDefault IsNot Nothing Then
            Return True
        End If
        Return False
    End Function


    Public Shared Function ListaEstafetasAtivos() As List(Of clsUtilizadores)
        adp_aux = dalUtilizadores.GetInstance
        Return adp_aux.ListaEstafetasAtivos()
    End Function

    Public Shared Function ListaEstafetasAtivosTodas() As List(Of clsUtilizadores)

        Dim lista As List(Of clsUtilizadores) = ListaEstafetasAtivos()

        If lista IsNot Nothing Then
            lista.Insert(0, New clsUtilizadores() With {.Username = "", .Nome = "Todos"})
        End If

        Return lista
    End Function

#End Region

End Class
