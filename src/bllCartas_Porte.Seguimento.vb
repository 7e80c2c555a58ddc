' Business-layer operations for waybill tracking, mostly shared pass-throughs to the object
' returned by DAL.dalCartas_Porte.GetInstance(), with a few steps of their own. Several write
' methods validate their arguments first and throw a plain Exception with a Portuguese message
' before any data call is made. A few methods reshape results: UPS accounts are cached in the
' shared ContasUPS list, the COD table is cut down to the current user's branch, and a complaint
' is given its type and packaging objects before the report is generated. The insurance and DAC
' methods share the adp_aux field: each assigns it and then uses it straight away.
Imports System.Math
Imports Classes
Imports System.Data.SqlClient

Partial Public Class bllCartas_Porte
    Inherits bllBase

#Region "Variaveis"

#End Region

#Region "Buscar"

    ''' <summary>
    ''' Collects scanning problems as messages instead of throwing, so the caller gets every problem
    ''' at once, and an empty list means the waybill passed. When Volumes is Nothing only the "no
    ''' packages" message is returned and the state and date checks are skipped. When Volumes is
    ''' set, Estado must not be Nothing, because ToLower is called on it.
    ''' </summary>
    Private Shared Function AnalisaErrosPicagem(ByVal CartaPorte As Classes.CartaPorteRecolhida) As List(Of String)

        Dim Erros As New List(Of String)()

        If CartaPorte.Volumes IsNot Nothing Then

            ' The lower-cased comparison makes "Anulada" and "ANULADA" both count as the cancelled
            ' state.
            If CartaPorte.Estado.ToLower() = "anulada" Then
                Erros.Add(String.Format("Estado inválido: {0}", CartaPorte.Estado))
            End If

            ' Only the days are compared, as the message prints only day, month and year.
            If CartaPorte.DataInicial.Date <> CartaPorte.Data.Date Then
                Erros.Add(String.Format("Dia da Carta de Porte {0} diferente da Picagem {1}", CartaPorte.Data.ToString("dd-MM-yyyy"), CartaPorte.DataInicial.ToString("dd-MM-yyyy")))
            End If

            ' Start and end of scanning must fall on the same day as each other, independent of
            ' the waybill date check above.
            If CartaPorte.DataInicial.Date <> CartaPorte.DataFinal.Date Then
                ' Because only the Date parts are compared, scanning that starts at 23:50 and ends
                ' at 00:10 the next day is reported here, even though only twenty minutes passed.
                Erros.Add(String.Format("Dia do inicio da picagem {0} diferente do dia de fim {1}", CartaPorte.DataInicial.ToString("dd-MM-yyyy"), CartaPorte.DataFinal.ToString("dd-MM-yyyy")))
            End If

        Else
            ' This fires only for a Nothing collection; a collection that exists but is empty goes
            ' through the checks above instead.
            Erros.Add("A carta de porte não tem pacotes")
        End If

        Return Erros

    End Function

    ''' <summary>
    ''' Lazy cache over the shared ContasUPS list: the DAL is queried only when the list is Nothing
    ''' or empty. If the DAL returns an empty list, every call queries again. Callers receive the
    ''' cached list itself, so changes they make to it are seen by later calls.
    ''' </summary>
    Public Shared Function getContasUPS() As List(Of clsContaTerceiros)

        If ContasUPS Is Nothing OrElse ContasUPS.Count = 0 Then
            ContasUPS = DAL.dalCartas_Porte.GetInstance().getContasUPS()
        End If

        Return ContasUPS

    End Function

    Public Shared Function ListaAtualizacaoEstados(ByVal cliente As String, ByVal Data As Date) As List(Of clsCP_Estados)
        Return DAL.dalCartas_Porte.GetInstance().ListaAtualizacaoEstados(cliente, Data)
    End Function

    Public Shared Function ListaAtualizacaoPODs(ByVal cliente As String, ByVal Data As Date) As List(Of ItemURL)
        Return DAL.dalCartas_Porte.GetInstance().ListaAtualizacaoPODs(cliente, Data)
    End Function

    Public Shared Function ListaAtualizacaoDACs(ByVal cliente As String, ByVal Data As Date) As List(Of ItemURL)
        Return DAL.dalCartas_Porte.GetInstance().ListaAtualizacaoDACs(cliente, Data)
    End Function

    ''' <summary>
    ''' Resolves a waybill identifier from the client code and the waybill number, both passed to
    ''' the DAL unchanged.
    ''' </summary>
    Public Shared Function getCartaPorteID(ByVal cliente As String, ByVal CartaPorte As String) As String
        Return DAL.dalCartas_Porte.GetInstance().getCartaPorteID(cliente, CartaPorte)
    End Function

    Public Shared Function getServicoFromAWB(ByVal CartaPorte As String) As String
        Return DAL.dalCartas_Porte.GetInstance().getServicoFromAWB(CartaPorte)
    End Function

    Public Shared Function getCartaPorteFromPacote(ByVal CartaPorte As String) As String
        Return DAL.dalCartas_Porte.GetInstance().getCartaPorteFromPacote(CartaPorte)
    End Function

    Public Shared Function getCartaPorte_ID(ByVal CartaPorte As String) As Guid
        Return DAL.dalCartas_Porte.GetInstance().getCartaPorte_ID(CartaPorte)
    End Function

    ''' <summary>
    ''' Declared without an As clause, so the result is typed Object and callers have to convert it.
    ''' </summary>
    Public Shared Function Ver_Filial_AWB(ByVal CartaPorte As String)
        Return DAL.dalCartas_Porte.GetInstance().Ver_Filial_AWB(CartaPorte)
    End Function

    ''' <summary>
    ''' The checks run in order and the first failure throws, so the DAL is never called with a
    ''' partly invalid extra. Valor must be strictly positive: 0 throws "Valor inválido", while 0.01
    ''' is accepted. Operador is passed through without being checked.
    ''' </summary>
    Public Shared Sub InserirCartaorteCustoExtra(ByVal umExtra As Classes.CartaPorteExtra, ByVal Operador As String)

        If umExtra Is Nothing Then
            Throw New Exception("Extra valor inválido")
        End If

        If Not umExtra.CartaPorte.HasValue Then
            Throw New Exception("Carta de porte inválida")
        End If

        If umExtra.Extra Is Nothing Then
            Throw New Exception("Extra valor inválido")
        End If

        If String.IsNullOrEmpty(umExtra.Descricao) Then
            Throw New Exception("Descrição inválida")
        End If

        If umExtra.Valor <= 0 Then
            Throw New Exception("Valor inválido")
        End If

        DAL.dalCartas_Porte.GetInstance().InserirCartaorteCustoExtra(umExtra, Operador)

    End Sub

    ''' <summary>
    ''' Uses the same checks as insertion except the value check, so an extra can be removed
    ''' whatever its Valor, but it still needs a waybill, an extra code and a description.
    ''' </summary>
    Public Shared Sub EliminarCartaPorteCustoExtra(ByVal umExtra As Classes.CartaPorteExtra, ByVal Operador As String)

        If umExtra Is Nothing Then
            Throw New Exception("Extra valor inválido")
        End If

        If Not umExtra.CartaPorte.HasValue Then
            Throw New Exception("Carta de porte inválida")
        End If

        If umExtra.Extra Is Nothing Then
            Throw New Exception("Extra valor inválido")
        End If

        If String.IsNullOrEmpty(umExtra.Descricao) Then
            Throw New Exception("Descrição inválida")
        End If

        DAL.dalCartas_Porte.GetInstance().EliminarCartaPorteCustoExtra(umExtra, Operador)

    End Sub

    Public Shared Function getExtras() As List(Of Extras)
        Return DAL.dalCartas_Porte.GetInstance().getExtras()
    End Function

    ''' <summary>
    ''' Unlike extras, a manual price of exactly zero is accepted; only negative Valor is rejected.
    ''' The supplier value and fuel-surcharge value are not checked, so negatives reach the DAL.
    ''' CartaPorte.Value is read only after HasValue has been confirmed.
    ''' </summary>
    Public Shared Sub RegistarPrecoManual(ByVal CartaPorte As Nullable(Of Guid), ByVal Valor As Decimal, ByVal ValorFornecedor As Decimal, ByVal ValorTaxaCombustivel As Decimal, ByVal Operador As String)

        If Not CartaPorte.HasValue Then
            Throw New Exception("Carta de porte inválida")
        End If

        If Valor < 0 Then
            Throw New Exception("Valor inválido")
        End If

        ' The Nullable is unwrapped here, so the DAL always receives a concrete Guid.
        DAL.dalCartas_Porte.GetInstance().RegistarPrecoManual(CartaPorte.Value, Valor, ValorFornecedor, ValorTaxaCombustivel, Operador)

    End Sub

    Public Shared Function getClienteReferenciaCartasPorte(ByVal cliente As String, ByVal Referencias As List(Of String)) As List(Of CartaPorteReferencia)
        Return DAL.dalCartas_Porte.GetInstance().getClienteReferenciaCartasPorte(cliente, Referencias)
    End Function

    ''' <summary>
    ''' Looks up logs by series and number; the overload further down looks them up by Guid.
    ''' </summary>
    Public Shared Function getCartaPorteLogs(ByVal Serie As String, ByVal Carta_Porte As Integer) As List(Of CartaPorteLog)
        Return DAL.dalCartas_Porte.GetInstance().getCartaPorteLogs(Serie, Carta_Porte)
    End Function

    Public Shared Function ProximoNumero() As String
        Return DAL.dalCartas_Porte.GetInstance().ProximoNumero()
    End Function

    Public Shared Sub AuditarVolume(ByVal auditoria As AuditoriaVolume)
        DAL.dalCartas_Porte.GetInstance().AuditarVolume(auditoria)
    End Sub

    Public Shared Sub AuditarVolumes(ByVal auditoria As List(Of AuditoriaVolume))
        DAL.dalCartas_Porte.GetInstance().AuditarVolumes(auditoria)
    End Sub

    Public Shared Function getAlertasFaturacao() As List(Of AlertaFaturacao)
        Return DAL.dalCartas_Porte.GetInstance().getAlertasFaturacao()
    End Function

    ''' <summary>
    ''' Both the operator and the observation text are required on the alert object itself.
    ''' IsNullOrEmpty lets whitespace-only text through.
    ''' </summary>
    Public Shared Sub gravarAlerta(ByVal umAlerta As Classes.CartaPorteAlertaFaturacao)

        If umAlerta Is Nothing Then
            Throw New Exception("Alerta inválido")
        End If

        If Not umAlerta.CartaPorte.HasValue Then
            Throw New Exception("Carta de porte inválida")
        End If

        If String.IsNullOrEmpty(umAlerta.Operador) Then
            Throw New Exception("Operador inválido")
        End If

        If String.IsNullOrEmpty(umAlerta.Observacoes) Then
            Throw New Exception("Descrição do alerta inválida")
        End If

        DAL.dalCartas_Porte.GetInstance().gravarAlerta(umAlerta)

    End Sub

    ''' <summary>
    ''' Only the alert and its waybill are checked; the Operador argument is forwarded without being
    ''' checked.
    ''' </summary>
    Public Shared Sub EliminarCartaPorteAlerta(ByVal umAlerta As Classes.CartaPorteAlertaFaturacao, ByVal Operador As String)

        If umAlerta Is Nothing Then
            Throw New Exception("Alerta inválido")
        End If

        If Not umAlerta.CartaPorte.HasValue Then
            Throw New Exception("Carta de porte inválida")
        End If

        DAL.dalCartas_Porte.GetInstance().EliminarCartaPorteAlerta(umAlerta, Operador)

    End Sub

    Public Shared Function getAlertaPorAprovarAdministracao() As List(Of PedidoAprovacaoAlerta)
        Return DAL.dalCartas_Porte.GetInstance().getAlertaPorAprovarAdministracao()
    End Function

    Public Shared Function getAlertaPorTratar(ByVal Alerta As Byte) As List(Of PedidoAprovacaoAlerta)
        Return DAL.dalCartas_Porte.GetInstance().getAlertaPorTratar(Alerta)
    End Function

    ''' <summary>
    ''' Marking an alert as handled requires Operador, whereas administrative approval below
    ''' requires OperadorAprovacao, so each step is tied to a different field of the same request
    ''' object.
    ''' </summary>
    Public Shared Sub RegistarAlertaTratado(ByVal umPedido As Classes.PedidoAprovacaoAlerta)

        If umPedido Is Nothing Then
            Throw New Exception("Pedido inválido")
        End If

        If String.IsNullOrEmpty(umPedido.Operador) Then
            Throw New Exception("Utilizador inválido")
        End If

        DAL.dalCartas_Porte.GetInstance().RegistarAlertaTratado(umPedido)

    End Sub

    ''' <summary>
    ''' A request with Operador filled but OperadorAprovacao empty is rejected here, even though it
    ''' would pass RegistarAlertaTratado.
    ''' </summary>
    Public Shared Sub RegistarAlertaAprovarAdministracao(ByVal umPedido As Classes.PedidoAprovacaoAlerta)

        If umPedido Is Nothing Then
            Throw New Exception("Pedido inválido")
        End If

        If String.IsNullOrEmpty(umPedido.OperadorAprovacao) Then
            Throw New Exception("Administrador inválido")
        End If

        DAL.dalCartas_Porte.GetInstance().RegistarAlertaAprovarAdministracao(umPedido)

    End Sub

    ''' <summary>
    ''' Fetches waybills for a batch of barcodes in one DAL call.
    ''' </summary>
    Public Shared Function Lista(ByVal Barcodes As List(Of String)) As List(Of clsCartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance().Lista(Barcodes)
    End Function

    Public Shared Sub RegistarEntregas(ByVal Entregas As List(Of RegistoEntrega))
        DAL.dalCartas_Porte.GetInstance().RegistarEntregas(Entregas)
    End Sub

    Public Shared Sub RegistarExtras(ByVal CartaPorte As Guid, ByVal Extra As String, ByVal Descricao As String, ByVal Valor As Decimal, ByVal ValorFornecedor As Decimal, ByVal TaxaCombustivel As String)
        DAL.dalCartas_Porte.GetInstance().RegistarExtras(CartaPorte, Extra, Descricao, Valor, ValorFornecedor, TaxaCombustivel)
    End Sub

    Public Shared Function getPODsDigitais() As List(Of PODDigital)
        Return DAL.dalCartas_Porte.GetInstance().getPODsDigitais()
    End Function

    Public Shared Sub EliminarPODsDigitais(ByVal Pods As List(Of Guid))
        DAL.dalCartas_Porte.GetInstance().EliminarPODsDigitais(Pods)
    End Sub

    ''' <summary>
    ''' Passes the waybill Guid and the requesting client straight to the DAL; no checks are made
    ''' here.
    ''' </summary>
    Public Shared Sub PedidoAnulacaoCartaPorteCliente(ByVal CartaPorte As Guid, ByVal Cliente As String)
        DAL.dalCartas_Porte.GetInstance().PedidoAnulacaoCartaPorteCliente(CartaPorte, Cliente)
    End Sub

    ''' <summary>
    ''' Returns the tracking numbers reported by the DAL for the given list, for example to skip
    ''' duplicates before InserirCartasPorteUPS.
    ''' </summary>
    Public Shared Function ExistTrackingNumbers(ByVal TrackingNumbers As List(Of String)) As List(Of String)
        Return DAL.dalCartas_Porte.GetInstance().ExistTrackingNumbers(TrackingNumbers)
    End Function

    Public Shared Sub InserirCartasPorteUPS(ByVal CartasPorte As List(Of clsCartas_Porte))
        DAL.dalCartas_Porte.GetInstance().InserirCartasPorteUPS(CartasPorte)
    End Sub

    Public Shared Sub AlterarCartaPorteCliente(ByVal ID As Guid, ByVal Cliente As String, ByVal Operador As String)
        DAL.dalCartas_Porte.GetInstance().AlterarCartaPorteCliente(ID, Cliente, Operador)
    End Sub


    ''' <summary>
    ''' Returns Nothing when the number matches no waybill or the waybill has no complaint, so
    ''' callers must check for Nothing before using the PDF. Otherwise the complaint's type and
    ''' packaging objects are filled from their ids. A blank id leaves the matching property as the
    ''' DAL loaded it.
    ''' </summary>
    Public Shared Function ImprimirReclamacao(ByVal CartaPorte As String) As EtiquetaPDFReturn

        Dim Carta As clsCartas_Porte = DAL.dalCartas_Porte.GetInstance().FichaNumero(CartaPorte)
        If Carta IsNot Nothing AndAlso Carta.Reclamacao IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(Carta.Reclamacao.TipoId) Then
                Carta.Reclamacao.Tipo = Reclamacoes.getTipoReclamacao(Carta.Reclamacao.TipoId)
            End If

            If Not String.IsNullOrWhiteSpace(Carta.Reclamacao.TipoEmbalagemId) Then
                Carta.Reclamacao.TipoEmbalagem = bllTipos_Pacote.Ficha(Carta.Reclamacao.TipoEmbalagemId)
            End If

            ' The enrichment above only changes the in-memory Carta handed to the report; nothing
            ' is written back to the database.
            Return TransReports.Gerar.ImprimirReclamacao(Carta)

        End If

        Return Nothing

    End Function

    Public Shared Function Pesquisa(ByVal parametros As PesquisaCartasPorte) As List(Of clsCartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance().Pesquisa(parametros)
    End Function

    ''' <summary>
    ''' Overload of getCartaPorteLogs that finds the waybill by its Guid instead of by series and
    ''' number.
    ''' </summary>
    Public Shared Function getCartaPorteLogs(ByVal ID As Guid) As List(Of CartaPorteLog)
        Return DAL.dalCartas_Porte.GetInstance().getCartaPorteLogs(ID)
    End Function

    Public Shared Sub AceitarCartaPorteSeguro(ByVal Estado_Seguro As String, ByVal Serie As String, ByVal Carta_Porte As Integer, ByVal Operador As String, ByVal ValorSeguro As Decimal, ByVal Tipo_Mercadoria_Seguro As String, ByVal Descricao_Mercadoria_Seguro As String)
        ' adp_aux is a shared field, so it is reassigned on every call and then used at once; the
        ' four insurance and DAC methods all use it this way.
        adp_aux = DAL.dalCartas_Porte.GetInstance()
        adp_aux.AceitarCartaPorteSeguro(Estado_Seguro, Serie, Carta_Porte, Operador, ValorSeguro, Tipo_Mercadoria_Seguro, Descricao_Mercadoria_Seguro)
    End Sub

    ''' <summary>
    ''' Same as AceitarCartaPorteSeguro, plus an explicit amount to charge (ValorSeguroCobrar) that
    ''' is passed alongside the insured value.
    ''' </summary>
    Public Shared Sub AceitarCartaPorteSeguroValorManual(ByVal Estado_Seguro As String, ByVal Serie As String, ByVal Carta_Porte As Integer, ByVal Operador As String, ByVal ValorSeguro As Decimal, ByVal ValorSeguroCobrar As Decimal, ByVal Tipo_Mercadoria_Seguro As String, ByVal Descricao_Mercadoria_Seguro As String)
        adp_aux = DAL.dalCartas_Porte.GetInstance()
        adp_aux.AceitarCartaPorteSeguroValorManual(Estado_Seguro, Serie, Carta_Porte, Operador, ValorSeguro, ValorSeguroCobrar, Tipo_Mercadoria_Seguro, Descricao_Mercadoria_Seguro)
    End Sub

    Public Shared Sub AnularCartaPorteDAC(ByVal Serie As String, ByVal Carta_Porte As Integer, ByVal Operador As String)
        adp_aux = DAL.dalCartas_Porte.GetInstance()
        adp_aux.AnularCartaPorteDAC(Serie, Carta_Porte, Operador)
    End Sub

    Public Shared Sub AdicionarCartaPorteDAC(ByVal Serie As String, ByVal Carta_Porte As Integer, ByVal Operador As String)
        adp_aux = DAL.dalCartas_Porte.GetInstance()
        adp_aux.AdicionarCartaPorteDAC(Serie, Carta_Porte, Operador)
    End Sub

    ''' <summary>
    ''' Collects warning messages for a shipment from its client, service, origin, destination and
    ''' package type; an empty list means there are no warnings.
    ''' </summary>
    Public Shared Function getCartasPorteAvisosExtras(ByVal Cliente As String, ByVal Servico As String, ByVal CodigoPostalOrigem As String, ByVal LocalidadeOrigem As String, ByVal PaisOrigem As String, ByVal CodigoPostalDestino As String, ByVal LocalidadeDestino As String, ByVal PaisDestino As String, ByVal TipoPacote As String) As List(Of String)
        Return DAL.dalCartas_Porte.GetInstance().getCartasPorteAvisosExtras(Cliente, Servico, CodigoPostalOrigem, LocalidadeOrigem, PaisOrigem, CodigoPostalDestino, LocalidadeDestino, PaisDestino, TipoPacote)
    End Function

    Public Shared Function getCartasPorteAvisosRedur(ByVal CodigoPostalDestino As String, ByVal PaisDestino As String) As List(Of String)
        Return DAL.dalCartas_Porte.GetInstance().getCartasPorteAvisosRedur(CodigoPostalDestino, PaisDestino)
    End Function


    ''' <summary>
    ''' Asks the DAL whether the destination postcode, locality and country fall in a UPS extended
    ''' zone.
    ''' </summary>
    Public Shared Function getSeZonaExtentidaUPS(ByVal CodigoPostalDestino As String, ByVal LocalidadeDestino As String, ByVal PaisDestino As String) As Boolean
        Return DAL.dalCartas_Porte.GetInstance().getSeZonaExtentidaUPS(CodigoPostalDestino, LocalidadeDestino, PaisDestino)
    End Function

    Public Shared Sub Registar_Provas_Entrega(ByVal Empresa As String, ByVal Carta_Porte_Ext As String, ByVal URL As String)
        DAL.dalCartas_Porte.GetInstance().Registar_Provas_Entrega(Empresa, Carta_Porte_Ext, URL)
    End Sub

    ''' <summary>
    ''' Internal variant of proof-of-delivery registration, keyed by series and number and carrying
    ''' the signature text as well as the URL.
    ''' </summary>
    Public Shared Sub Registar_Provas_Entrega_Int(ByVal Serie As String, ByVal Carta_Porte As String, ByVal Assinatura As String, ByVal URL As String)
        DAL.dalCartas_Porte.GetInstance().Registar_Provas_Entrega_Int(Serie, Carta_Porte, Assinatura, URL)
    End Sub

    ''' <summary>
    ''' Users whose branch is not "sede" get only the rows whose Filial column matches their branch.
    ''' For example, 10 rows with 3 for "Porto" give a "Porto" user a new table of 3 rows, while a
    ''' "sede" user gets all 10. A Nothing table from the DAL is returned as Nothing.
    ''' </summary>
    Public Shared Function getCartasPorteCOD() As DataTable
        Dim t As DataTable = DAL.dalCartas_Porte.GetInstance().getCartasPorteCOD()

        If t IsNot Nothing Then

            If bllUtilizadores.UtilizadorAtual.Filial <> "sede" Then
                ' The count check comes first because CopyToDataTable throws on an empty sequence,
                ' so a branch with no matches has to take the Clear path instead.
                If t.Select("Filial = '" & bllUtilizadores.UtilizadorAtual.Filial & "'").Count() > 0 Then
                    Dim rows = t.Select("Filial = '" & bllUtilizadores.UtilizadorAtual.Filial & "'").ToList()
                    ' From here t refers to a new table holding copies of the matching rows, not
                    ' the table the DAL returned.
                    t = rows.CopyToDataTable()
                Else
                    ' Clear removes the rows but keeps the columns, so the caller still gets a
                    ' table with the expected schema, just with no rows.
                    t.Clear()
                End If
            End If

        End If

        Return t
    End Function

    Public Shared Sub AlterarServico(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Servico As String, ByVal Utilizador As String)
        DAL.dalCartas_Porte.GetInstance().AlterarServico(Carta_Porte, Serie, Servico, Utilizador)
    End Sub

    ''' <summary>
    ''' All filters, including the Datas flag that goes with the date range, are passed to the DAL
    ''' unchanged; no filtering happens in this layer.
    ''' </summary>
    Public Shared Function Ver_CP_Seguimentos(ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As DateTime, ByVal Data_Fim As DateTime, ByVal Empresa As String, ByVal EnviosUrgentes As Boolean, ByVal Zona As String, ByVal Incidencias As Boolean) As List(Of clsCliente_Cartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance().Ver_CP_Seguimentos(Servico, Datas, Data_Inicio, Data_Fim, Empresa, EnviosUrgentes, Zona, Incidencias)
    End Function

    Public Shared Function Ver_CP_SeguimentosReclamadas(ByVal Servico As String, ByVal Datas As Boolean, ByVal Data_Inicio As DateTime, ByVal Data_Fim As DateTime, ByVal Empresa As String) As List(Of clsCliente_Cartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance().Ver_CP_SeguimentosReclamadas(Servico, Datas, Data_Inicio, Data_Fim, Empresa)
    End Function

    Public Shared Sub AlterarSeguimentoObservacoes(ByVal ID As String, ByVal Observacoes As String, ByVal Erro_Faturacao As Boolean, ByVal AcompanhamentoManual As Boolean, ByVal EnvioUrgente As Boolean, ByVal Operador As String)
        DAL.dalCartas_Porte.GetInstance().AlterarSeguimentoObservacoes(ID, Observacoes, Erro_Faturacao, AcompanhamentoManual, EnvioUrgente, Operador)
    End Sub

    Public Shared Function ListaAbertas() As List(Of clsCliente_Cartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance().ListaAbertas()
    End Function

    Public Shared Function Ver_CP_Espera_Levantamento(ByVal Empresa As String, ByVal Servico As String) As List(Of clsCliente_Cartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance().Ver_CP_Espera_Levantamento(Empresa, Servico)
    End Function

    Public Shared Function Ver_Cartas_Porte_Seguro() As List(Of CartaPorteSeguro)
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Porte_Seguro()
    End Function

    Public Shared Function ver_Cartas_Porte_Seguro_Pendente() As List(Of CartaPorteSeguro)
        Return DAL.dalCartas_Porte.GetInstance().ver_Cartas_Porte_Seguro_Pendente()
    End Function

    ''' <summary>
    ''' Registers insurance for the whole list in one DAL call.
    ''' </summary>
    Public Shared Sub Registar_Seguro(ByVal lstCPs As List(Of CartaPorteSeguro))
        DAL.dalCartas_Porte.GetInstance().Registar_Seguro(lstCPs)
    End Sub

    Public Shared Function Ver_Cartas_Portes_CODs_Cartas(ByVal ID As Guid) As DataTable
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_CODs_Cartas(ID)
    End Function

    Public Shared Function Ver_Cartas_Portes_DACs_Cartas(ByVal ID As Guid) As DataTable
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_DACs_Cartas(ID)
    End Function

    Public Shared Function Numero_CP_Espera_Guias() As Integer
        Return DAL.dalCartas_Porte.GetInstance().Numero_CP_Espera_Guias()
    End Function

    Public Shared Function Ver_CP_Seguimentos_Cliente(ByVal Cliente As String, ByVal Datas As Boolean, ByVal Data_Inicio As DateTime, ByVal Data_Fim As DateTime) As List(Of clsServico_Cartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance().Ver_CP_Seguimentos_Cliente(Cliente, Datas, Data_Inicio, Data_Fim)
    End Function

    ''' <summary>
    ''' Registers a DAC dispatch for the list and returns the Guid produced by the DAL.
    ''' </summary>
    Public Shared Function Registar_Envio_Cartas_Portes_DACs(ByVal Lista As List(Of clsCliente_Carta_Porte_DACs)) As Guid
        Return DAL.dalCartas_Porte.GetInstance().Registar_Envio_Cartas_Portes_DACs(Lista)
    End Function

    Public Shared Function Ver_Cartas_Portes_DACs_Abertas(ByVal Empresa As String) As List(Of clsCliente_Carta_Porte_DACs)
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_DACs_Abertas(Empresa)
    End Function

    Public Shared Function Ver_Cartas_Portes_DACs_Falta_Assinatura(ByVal Empresa As String) As List(Of clsCliente_Carta_Porte_DACs)
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_DACs_Falta_Assinatura(Empresa)
    End Function

    ''' <summary>
    ''' Export variant of the open-DAC query, returning a DataTable instead of typed objects.
    ''' </summary>
    Public Shared Function Ver_Cartas_Portes_DACs_Abertas_Exportar(ByVal Empresa As String) As DataTable
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_DACs_Abertas_Exportar(Empresa)
    End Function

    Public Shared Sub Alterar_Carta_Porte_DACs(ByVal umaCarta_Porte As clsCarta_Porte_DACs)
        DAL.dalCartas_Porte.GetInstance().Alterar_Carta_Porte_DACs(umaCarta_Porte)
    End Sub

    Public Shared Sub Alterar_Carta_Porte_CODs(ByVal umaCarta_Porte As clsCarta_Porte_CODs)
        DAL.dalCartas_Porte.GetInstance().Alterar_Carta_Porte_CODs(umaCarta_Porte)
    End Sub

    Public Shared Function Ver_Cartas_Portes_CODs_Abertas_Exportar(ByVal Empresa As String) As DataTable
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_CODs_Abertas_Exportar(Empresa)
    End Function

    ''' <summary>
    ''' COD counterpart of Registar_Envio_Cartas_Portes_DACs, likewise returning the Guid produced
    ''' by the DAL.
    ''' </summary>
    Public Shared Function Registar_Envio_Cartas_Portes_CODs(ByVal Lista As List(Of clsCliente_Carta_Porte_CODs)) As Guid
        Return DAL.dalCartas_Porte.GetInstance().Registar_Envio_Cartas_Portes_CODs(Lista)
    End Function

    Public Shared Function Ver_Cartas_Portes_CODs_Abertas(ByVal Empresa As String) As List(Of clsCliente_Carta_Porte_CODs)
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_CODs_Abertas(Empresa)
    End Function

    Public Shared Function Ver_Cartas_Portes_CODs_Falta_Assinatura(ByVal Empresa As String) As List(Of clsCliente_Carta_Porte_CODs)
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_CODs_Falta_Assinatura(Empresa)
    End Function

    Public Shared Function Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(ByVal Empresa As String) As DataTable
        Return DAL.dalCartas_Porte.GetInstance().Ver_Cartas_Portes_CODs_Falta_Assinatura_Exportar(Empresa)
    End Function

    ''' <summary>
    ''' Declared without an As clause, so the DAL result is returned as Object.
    ''' </summary>
    Public Shared Function RegistarEmailAlteracaoPrecoManual(ByVal CartaPorte As String, ByVal PrecoManual As Decimal, ByVal PrecoManualFornecedor As Decimal, ByVal PrecoManualTaxaCombustivel As Decimal, ByVal NomeOperador As String, ByVal Data As DateTime)
        Return DAL.dalCartas_Porte.GetInstance().RegistarEmailAlteracaoPrecoManual(CartaPorte, PrecoManual, PrecoManualFornecedor, PrecoManualTaxaCombustivel, NomeOperador, Data)
    End Function

    Public Shared Function RegistarEmailCartasPortesCODs(ByVal Lista As List(Of clsCliente_Carta_Porte_CODs)) As Guid
        Return DAL.dalCartas_Porte.GetInstance().RegistarEmailCartasPortesCODs(Lista)
    End Function

    Public Shared Sub AlterarCartaPorteEmpresa(ByVal alteracao As CartaPorteEmpresa, ByVal Operador As String)
        DAL.dalCartas_Porte.GetInstance().AlterarCartaPorteEmpresa(alteracao, Operador)
    End Sub

    ''' <summary>
    ''' The courier and date are used twice: once to build the COD delivery list through
    ''' ListaEntregasCOD, and again with that list when the PDF guide is generated, so the guide's
    ''' header matches its rows.
    ''' </summary>
    Public Shared Function GerarGuiaEntregasCOD(ByVal Estafeta As String, ByVal Data As DateTime) As EtiquetaPDFReturn
        Return TransReports.Gerar.GerarGuiaEntregasCOD(Estafeta, Data, ListaEntregasCOD(Estafeta, Data))
    End Function

    ''' <summary>
    ''' Same as the single-courier guide but for every courier on the date, with the data coming
    ''' from ListaEntregasCODTodos.
    ''' </summary>
    Public Shared Function GerarGuiaEntregasCODTodos(ByVal Data As DateTime) As EtiquetaPDFReturn
        Return TransReports.Gerar.GerarGuiaEntregasCODTodos(Data, ListaEntregasCODTodos(Data))
    End Function

    Public Shared Function Ver_CP_Entrada_Armazem(Filial As String) As List(Of clsEntradasArmazem)
        Return DAL.dalCartas_Porte.GetInstance().Ver_CP_Entrada_Armazem(Filial)
    End Function

#End Region

End Class
