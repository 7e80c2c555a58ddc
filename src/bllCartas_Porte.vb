' Validates shipment waybill objects (clsCartas_Porte) in separate stages and normalises them in
' place as it goes. Validar_Carta_Porte checks the general fields and collects every problem into
' one exception. It also derives the type, package numbering, total weight and defaults.
' ValidarCartaPorteServico and ValidarCartaPortePacotes need Servico_Ficha already loaded on the
' waybill. They compare the waybill against that service record: options the service lacks are
' cleared or rejected, carrier account data is copied in, and each package is checked against size
' and weight limits. ValidarCartaPortePacotes reads Pacotes.Count directly, so it relies on
' Validar_Carta_Porte having replaced a Nothing list with an empty one.
Imports Classes
Imports Transportes.Global.Common
Imports Integration.Fornecedores.CTTExpresso

Partial Public Class bllCartas_Porte
    Inherits bllBase

    Public Shared Property ContasUPS As List(Of Classes.clsContaTerceiros)

    Public Shared Property VolumetriaServico As Decimal

    ''' <summary>
    ''' Shared cache for every caller in the process; once it holds a non-empty value, the
    ''' configuration is not read again.
    ''' </summary>
    Private Shared _ServicoInterno As String

    ''' <summary>
    ''' Lazily loads the "ServicoInterno" configuration record and throws if the record is missing;
    ''' if the stored Valor is empty, the record is re-read on every call because the cache test is
    ''' IsNullOrEmpty.
    ''' </summary>
    Private Shared Function ServicoInterno() As String
        If String.IsNullOrEmpty(_ServicoInterno) Then
            Dim fichaConfiguracao = bllConfiguracao.Ficha("ServicoInterno")
            If fichaConfiguracao Is Nothing Then
                Throw New Exception("Falta definir o serviço interno.")
            End If
            _ServicoInterno = fichaConfiguracao.Valor
        End If
        Return _ServicoInterno
    End Function

    ''' <summary>
    ''' Never returns False: most failed checks append a line to message and all of them are thrown
    ''' together at the end, while a missing Tipo_Pacote or a failing service lookup ends it
    ''' earlier; the waybill is modified even when the call throws.
    ''' </summary>
    Public Shared Function Validar_Carta_Porte(ByRef umaCarta_Porte As clsCartas_Porte) As Boolean


        Dim message As String = ""
        '  Definir o tipo de carta de porte.
        umaCarta_Porte.Total_Pacotes = If(umaCarta_Porte.Pacotes Is Nothing, 0, umaCarta_Porte.Pacotes.Count)
        ' Total_Pacotes is counted before the Nothing list is replaced, so a missing list gives 0;
        ' the empty list lets the loop and the Count checks below run without a null test.
        If umaCarta_Porte.Pacotes Is Nothing Then umaCarta_Porte.Pacotes = New List(Of clsCP_Pacotes)
        ' Type rule: PT to PT is "N"; PT to elsewhere, or both ends in the same foreign country
        ' (e.g. ES to ES), is "E"; elsewhere to PT is "I"; two different foreign countries leave
        ' it Nothing. Both country codes are dereferenced here, so they must be non-null on entry;
        ' the emptiness checks below only report empty strings.
        If umaCarta_Porte.PaisRemetente.ToUpper = "PT" AndAlso umaCarta_Porte.PaisDestinatario.ToUpper = "PT" Then
            umaCarta_Porte.Tipo = "N"
        ElseIf umaCarta_Porte.PaisRemetente.ToUpper = "PT" OrElse umaCarta_Porte.PaisRemetente.ToUpper = umaCarta_Porte.PaisDestinatario.ToUpper Then
            umaCarta_Porte.Tipo = "E"
        ElseIf umaCarta_Porte.PaisDestinatario.ToUpper = "PT" Then
            umaCarta_Porte.Tipo = "I"
        Else
            umaCarta_Porte.Tipo = Nothing
        End If
        ' Set unconditionally before any check, so a waybill that fails validation still carries
        ' "Aberta" afterwards.
        umaCarta_Porte.Estado = "Aberta"

        ' Tipo is cleared when no branch above matches. In VB, "= Nothing" on a string is true
        ' for both Nothing and "", so this catches only an unset Tipo.
        If umaCarta_Porte.Tipo = Nothing Then
            message += "Pelo menos um dos endereços tem de ser em Portugal." + Environment.NewLine
        End If

        ' Thrown at once rather than collected because Tipo_Pacote is lowercased below and copied
        ' onto every package.
        If String.IsNullOrEmpty(umaCarta_Porte.Tipo_Pacote) Then
            Throw New Exception("Tem de especificar o tipo de pacote.")
        End If

        'Calcular peso total volumetrico e peso.
        'Calcular no caso de existir varios pacotes
        'este peso sera a soma.
        umaCarta_Porte.Total_Kgs = 0

        'Alterado em 2009-12-22
        'Troca de numeração dos volumes se ja estiver manualmente
        Dim contador_pack As Int16 = 0

        ' Used as a flag: it starts non-empty and is cleared by any package without a description,
        ' so one blank package triggers the message; with no packages it stays set and only the
        ' package-count message fires.
        Dim contem_descricao As String = "."

        ' Renumbers Id_Pacote from 1 in list order, replacing any manual numbering, and rounds
        ' each weight before summing so Total_Kgs equals the sum of stored weights, e.g. 1.234 and
        ' 2.346 become 1.23 and 2.35, total 3.58.
        For Each umPacote In umaCarta_Porte.Pacotes
            contador_pack += 1
            umPacote.Id_Pacote = contador_pack

            umPacote.Peso = Math.Round(umPacote.Peso, 2)
            umaCarta_Porte.Total_Kgs += umPacote.Peso

            umPacote.Tipo_Pacote = umaCarta_Porte.Tipo_Pacote

            If String.IsNullOrEmpty(umPacote.Descricao) Then
                contem_descricao = ""
            End If

        Next

        If String.IsNullOrEmpty(contem_descricao) Then
            message += ("Tem de especificar a descrição da mercadoria.") + Environment.NewLine
        End If

        ' Envelopes ("ltr") may have a zero total weight; every other package type must weigh more
        ' than zero in total.
        If umaCarta_Porte.Total_Kgs <= 0 AndAlso
            Not umaCarta_Porte.Tipo_Pacote.ToLower = "ltr" Then
            message += ("O peso da expedição tem de ser superior a 0.") + Environment.NewLine
        End If

        If umaCarta_Porte.Pacotes.Count = 0 Then
            message += ("Tem de ter pelo menos 1 pacote.") + Environment.NewLine
        End If

        ' An envelope waybill may hold at most one package.
        If umaCarta_Porte.Tipo_Pacote.ToLower = "ltr" AndAlso umaCarta_Porte.Pacotes.Count > 1 Then
            message += "No envio de envelopes só pode conter 1 volume." + Environment.NewLine
        End If


        ' An unset recipient type defaults to "E".
        If umaCarta_Porte.Tipo_Destinatario = Nothing OrElse umaCarta_Porte.Tipo_Destinatario = "" Then
            umaCarta_Porte.Tipo_Destinatario = "E"
        End If

        If String.IsNullOrEmpty(umaCarta_Porte.NomeRemetente) Then
            message += "Tem de preencher o remetente." + Environment.NewLine
        End If

        If String.IsNullOrEmpty(umaCarta_Porte.Morada1Remetente) Then
            message += "Tem de preencher a morada na origem." + Environment.NewLine
        End If

        If String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalRemetente) Then
            message += "Tem de preencher o código postal na origem." + Environment.NewLine
        End If

        If String.IsNullOrEmpty(umaCarta_Porte.CidadeRemetente) Then
            message += "Tem de preencher a cidade na origem." + Environment.NewLine
        End If

        If String.IsNullOrEmpty(umaCarta_Porte.PaisRemetente) Then
            message += "Tem de preencher o país na origem." + Environment.NewLine
        End If


        'Validar Email

        If Not String.IsNullOrEmpty(umaCarta_Porte.EmailRemetente) Then
            ' After trimming, the address must be unchanged by ValidatorHelper.EmailCleanInput and
            ' pass EmailsValid; input that cleaning would alter is reported as invalid, not
            ' silently corrected.
            umaCarta_Porte.EmailRemetente = umaCarta_Porte.EmailRemetente.TrimStart.TrimEnd
            If umaCarta_Porte.EmailRemetente <> ValidatorHelper.EmailCleanInput(umaCarta_Porte.EmailRemetente) OrElse Not ValidatorHelper.EmailsValid(umaCarta_Porte.EmailRemetente) Then
                message += "O email do remetente é inválido" + Environment.NewLine
            End If
        End If

        If Not String.IsNullOrEmpty(umaCarta_Porte.TelefoneRemetente) Then
            ' Spaces are removed before the UPS check below, which only tests for emptiness.
            umaCarta_Porte.TelefoneRemetente = umaCarta_Porte.TelefoneRemetente.Replace(" ", "")
        End If

        ' This lookup runs before the empty-service check further down, so whatever Ficha does
        ' with an empty or unknown code happens first; it also uses the service code as entered,
        ' before the T21 substitution below.
        Dim empresaServico = bllServicos.Ficha(umaCarta_Porte.Servico).Empresa

        ' UPS shipments additionally require sender phone, sender email and recipient email.
        If empresaServico.ToUpper = "UPS" Then
            If String.IsNullOrEmpty(umaCarta_Porte.TelefoneRemetente) Then
                message += "Tem de preencher o telefone do remetente." + Environment.NewLine
            End If

            If String.IsNullOrEmpty(umaCarta_Porte.EmailRemetente) Then
                message += "Tem de preencher o email do remetente." + Environment.NewLine
            End If

            If String.IsNullOrEmpty(umaCarta_Porte.EmailDestinatario) Then
                message += "Tem de preencher o email do destinatário." + Environment.NewLine
            End If

        End If

        If String.IsNullOrEmpty(umaCarta_Porte.NomeDestinatario) Then
            message += "Tem de preencher o destinatário." + Environment.NewLine
        End If

        ' Recipient phone is required for every carrier and stored without spaces.
        If String.IsNullOrEmpty(umaCarta_Porte.TelefoneDestinatario) Then
            message += "Tem de preencher o telefone do destinatário." + Environment.NewLine
        Else
            umaCarta_Porte.TelefoneDestinatario = umaCarta_Porte.TelefoneDestinatario.Replace(" ", "")
        End If


        If String.IsNullOrEmpty(umaCarta_Porte.Morada1Destinatario) Then
            message += "Tem de preencher a morada no destino." + Environment.NewLine
        End If

        If String.IsNullOrEmpty(umaCarta_Porte.CodigoPostalDestinatario) Then
            message += "Tem de preencher o código postal no destino." + Environment.NewLine
        End If

        If String.IsNullOrEmpty(umaCarta_Porte.CidadeDestinatario) Then
            message += "Tem de preencher a cidade no destino." + Environment.NewLine
        End If

        If String.IsNullOrEmpty(umaCarta_Porte.PaisDestinatario) Then
            message += "Tem de preencher o país no destino." + Environment.NewLine
        End If

        'Validar Email

        If Not String.IsNullOrEmpty(umaCarta_Porte.EmailDestinatario) Then
            umaCarta_Porte.EmailDestinatario = umaCarta_Porte.EmailDestinatario.TrimStart.TrimEnd
            If umaCarta_Porte.EmailDestinatario <> ValidatorHelper.EmailCleanInput(umaCarta_Porte.EmailDestinatario) OrElse Not ValidatorHelper.EmailsValid(umaCarta_Porte.EmailDestinatario) Then
                message += "O email do destinatário é inválido" + Environment.NewLine
            End If

        End If

        ' Se o seguro esta selecionado..
        If umaCarta_Porte.Seguro Then
            ' With insurance, the goods value must be positive and a goods type chosen; type "99"
            ' also needs a free-text description.
            If umaCarta_Porte.Valor_Mercadoria <= 0 Then message += "SEGURO: Tem de definir o valor da mercadoria." + Environment.NewLine
            If umaCarta_Porte.Tipo_Mercadoria_Seguro = "" Then message += "SEGURO: Tem que selecionar o tipo de mercadoria." + Environment.NewLine
            If umaCarta_Porte.Tipo_Mercadoria_Seguro = "99" AndAlso umaCarta_Porte.Descricao_Mercadoria_Seguro = "" Then message += "SEGURO: Tem que descrever a tipologia de carga."
        End If

        ' Servico selecionado
        If String.IsNullOrEmpty(umaCarta_Porte.Servico) Then
            message += "Tem de escolher o serviço." + Environment.NewLine
        End If

        ' Cliente
        If String.IsNullOrEmpty(umaCarta_Porte.Cliente) Then
            message += "Tem de escolher o cliente." + Environment.NewLine
        End If

        ' Utilizador
        If String.IsNullOrEmpty(umaCarta_Porte.Utilizador) Then
            message += "Tem de escolher o utilizador." + Environment.NewLine
        End If

        ' Data de recolha
        If (umaCarta_Porte.CartaPorteRecolha AndAlso (umaCarta_Porte.Data_Recolha IsNot Nothing AndAlso umaCarta_Porte.Data_Recolha < Now.Date)) OrElse umaCarta_Porte.CartaPorteRecolha = True AndAlso umaCarta_Porte.Data_Recolha Is Nothing Then
            ' For a pickup waybill, the start date must be present and not before today; only the
            ' date part of Now is used, so any time earlier today still passes, while yesterday at
            ' 23:00 fails.
            message += "Data de recolha inválida" + Environment.NewLine
        End If
        If (umaCarta_Porte.CartaPorteRecolha AndAlso (umaCarta_Porte.DataRecolhaFinal IsNot Nothing AndAlso umaCarta_Porte.DataRecolhaFinal < Now.Date)) OrElse umaCarta_Porte.CartaPorteRecolha = True AndAlso umaCarta_Porte.DataRecolhaFinal Is Nothing Then
            ' The same rule applies to the end of the pickup window; the two dates are not
            ' compared with each other.
            message += "Data de recolha inválida" + Environment.NewLine
        End If

        ' Preenchimento obrigatorio de um estado nos USA
        If (umaCarta_Porte.PaisDestinatario = "US" OrElse umaCarta_Porte.PaisDestinatario = "CA") AndAlso
            String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoDestinatario) Then
            ' The state is required only when the country is exactly "US" or "CA" (case-sensitive
            ' here, unlike the PT tests); for any other country the else branch blanks a leftover
            ' state, and a US/CA entry keeps its state.
            message += "Tem de escolher o estado de destino." + Environment.NewLine
        Else
            ' limpar o campo caso ele esteja preenchidos
            If Not (umaCarta_Porte.PaisDestinatario = "US" OrElse umaCarta_Porte.PaisDestinatario = "CA") Then
                umaCarta_Porte.USA_EstadoDestinatario = ""
            End If
        End If
        If (umaCarta_Porte.PaisRemetente = "US" OrElse umaCarta_Porte.PaisRemetente = "CA") AndAlso
        String.IsNullOrEmpty(umaCarta_Porte.USA_EstadoRemetente) Then
            ' Same rule for the sender side: a US/CA origin needs a state, any other origin has it
            ' cleared.
            message += "Tem de escolher o estado de envio." + Environment.NewLine
        Else
            ' limpar o campo caso ele esteja preenchidos
            If Not (umaCarta_Porte.PaisRemetente = "US" OrElse umaCarta_Porte.PaisRemetente = "CA") Then
                umaCarta_Porte.USA_EstadoRemetente = ""
            End If
        End If


        ' Validar o Contra Reembolso
        If umaCarta_Porte.Contra_Reembolso AndAlso umaCarta_Porte.Valor = 0 Then
            ' Only zero is rejected, so a negative cash-on-delivery amount passes this check.
            message += "Tem de especificar o valor do contra reembolso." + Environment.NewLine
        End If
        ' Set a zero quando nao existir um contra reembolso.
        If Not umaCarta_Porte.Contra_Reembolso Then
            ' Zeroing the amount here is what lets ValidarCartaPorteServico treat Valor > 0 as
            ' "cash on delivery requested".
            umaCarta_Porte.Valor = 0
        End If

        ' validar se a recolha ja foi exportada.
        If umaCarta_Porte.Recolha_Exportada Then
            ' A waybill whose pickup was already exported cannot pass validation again.
            message += "A recolha já foi exportada." + Environment.NewLine
        End If

        ' no caso do seguro nao estar selecionado o campo fica a zero.
        If Not umaCarta_Porte.Seguro Then
            ' The goods value only matters with insurance, so it is zeroed otherwise.
            umaCarta_Porte.Valor_Mercadoria = 0
        End If

        If umaCarta_Porte.PaisDestinatario.ToUpper = "PT" AndAlso umaCarta_Porte.CodigoPostalDestinatario.StartsWith("9") AndAlso
            umaCarta_Porte.Servico.ToUpper = "T21" Then
            ' A PT destination whose postal code starts with "9" has service T21 replaced by
            ' "NilhasM"; the match is case-insensitive on the service code.
            umaCarta_Porte.Servico = "NilhasM"
        End If
        ' Delivery window: no start clears the end, a start alone copies it into the end, and when
        ' both are set they must fall on the same calendar day, with a reversed pair swapped, e.g.
        ' 15:00 and 09:00 become 09:00 to 15:00.
        If umaCarta_Porte.DataEntregaInicial Is Nothing Then
            umaCarta_Porte.DataEntregaFinal = Nothing
        ElseIf umaCarta_Porte.DataEntregaFinal Is Nothing Then
            umaCarta_Porte.DataEntregaFinal = umaCarta_Porte.DataEntregaInicial
        Else
            If umaCarta_Porte.DataEntregaInicial.Value.Date <> umaCarta_Porte.DataEntregaFinal.Value.Date Then
                message += "A data de recolha inicial tem de ser mesmo dia que a final." + Environment.NewLine
            Else
                If umaCarta_Porte.DataEntregaInicial.Value > umaCarta_Porte.DataEntregaFinal.Value Then
                    Dim data = umaCarta_Porte.DataEntregaInicial.Value
                    umaCarta_Porte.DataEntregaInicial = umaCarta_Porte.DataEntregaFinal
                    umaCarta_Porte.DataEntregaFinal = data
                End If
            End If
        End If


        ' An access point delivery needs the recipient email and an address object; an address
        ' without an id gets a new Guid, and AccessPointMoradaID is only updated in that case.
        If Not String.IsNullOrEmpty(umaCarta_Porte.AccessPointID) Then
            If String.IsNullOrEmpty(umaCarta_Porte.EmailDestinatario) Then
                message += "Nas entregas em Access Point é necessário indicar o email do destinatário" + Environment.NewLine
            End If
            If umaCarta_Porte.AccessPointMorada Is Nothing Then
                message += "Nas entregas em Access Point é necessário indicar a morada do Access Point" + Environment.NewLine
            Else
                If Not umaCarta_Porte.AccessPointMorada.Morada.HasValue Then
                    umaCarta_Porte.AccessPointMorada.Morada = Guid.NewGuid
                    umaCarta_Porte.AccessPointMoradaID = umaCarta_Porte.AccessPointMorada.Morada
                End If
            End If
        End If

        ' All collected messages, one per line, are raised as a single exception.
        If Not String.IsNullOrEmpty(message) Then
            Throw New Exception(message)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Unlike Validar_Carta_Porte, every check here throws on the first failure. The caller must
    ''' have loaded Servico_Ficha; umcliente supplies the carrier account data and the default
    ''' branch.
    ''' </summary>
    Public Shared Sub ValidarCartaPorteServico(ByRef umaCarta_Porte As clsCartas_Porte,
                                               umcliente As clsUtilizadores)
        If umaCarta_Porte.Servico_Ficha Is Nothing Then
            Throw New Exception("Serviço Inválido.")
        End If
        If Not umaCarta_Porte.Servico_Ficha.Ativo Then
            Throw New Exception("O serviço está desativado.")
        End If

        'Se é um serviço válido para o país ao qual é enviado.
        Dim vservico = DAL.dalCartas_Porte.GetInstance().getSeServicoZona(umaCarta_Porte.Servico,
                                                                          umaCarta_Porte.PaisDestinatario,
                                                                          umaCarta_Porte.PaisRemetente,
                                                                          umaCarta_Porte.CodigoPostalRemetente,
                                                                          umaCarta_Porte.CodigoPostalDestinatario)

        ' getSeServicoZona decides from both countries and postal codes whether the service covers
        ' this route.
        If Not vservico Then
            Throw New Exception("O serviço selecionado não é válido para este destino!")
        End If

        'Verificar se o serviço que o clientes tem para faturação associa é válido para a carta de porte
        Dim servicos = bllServicos.ListaAtivosETiposDeVolumesCliente(umaCarta_Porte.Cliente)

        ' Becomes 1 when the client's active services include the waybill service, compared
        ' case-insensitively; the extra condition only stops it being set again.
        Dim servicoValido As Integer = 0

        For Each servico In servicos
            If servico.Servico.ToLower = umaCarta_Porte.Servico.ToLower AndAlso servicoValido = 0 Then
                servicoValido = 1
            End If
        Next

        ' Serviço de fatuação
        Dim servicoFaturacao = IIf(String.IsNullOrEmpty(umaCarta_Porte.ServicoFaturacao),
                           umaCarta_Porte.Servico,
                           umaCarta_Porte.ServicoFaturacao)

        ' Fuel rates are fetched for the billing service, which falls back to Servico when
        ' ServicoFaturacao is empty; IIf returns Object, hence the ToString below.
        Dim taxasCombustivel = bllServicos.TaxaCombustivelServicosCliente(umaCarta_Porte.Cliente, servicoFaturacao)

        Dim taxacombustivel As Decimal
        ' With a non-empty rate list, the last entry matching the billing service wins, and no
        ' match leaves 0, which then overwrites Taxa_Combustivel. An empty list sets -1, so the
        ' existing rate is kept. E.g. [T21 at 5.5] with "t21" gives 5.5; [X at 3] gives 0.
        If (taxasCombustivel.Count > 0) Then
            ' Verificar input utente com servicos de faturação
            For Each taxaCliente In taxasCombustivel
                If taxaCliente.Servico.ToLower = servicoFaturacao.ToString.ToLower Then
                    taxacombustivel = taxaCliente.Valor
                End If
            Next
        Else
            taxacombustivel = -1
        End If

        ' Taxa combustivel
        umaCarta_Porte.Taxa_Combustivel = IIf(taxacombustivel >= 0, taxacombustivel, umaCarta_Porte.Taxa_Combustivel)

        ' The external number is reset and the carrier company and carrier service code are copied
        ' from the service record, which drives the carrier branch below.
        umaCarta_Porte.Num_Carta_Porte_Ext = ""
        umaCarta_Porte.Empresa_Externa = umaCarta_Porte.Servico_Ficha.Empresa
        umaCarta_Porte.Servico_Ext = umaCarta_Porte.Servico_Ficha.Empresa_Servico


        ' Options the service lacks are switched off silently here; cash on delivery, document
        ' signature and insurance are refused with an exception instead.
        If Not umaCarta_Porte.Servico_Ficha.Entrega_Sabado Then
            umaCarta_Porte.EntregaSabado = False
        End If
        ' Valor is 0 whenever Contra_Reembolso is off (set in Validar_Carta_Porte), so this only
        ' fires for a real cash-on-delivery request.
        If Not umaCarta_Porte.Servico_Ficha.Cobranca AndAlso
            umaCarta_Porte.Valor > 0 Then
            Throw New Exception("O serviço não permite contra reembolso!")
        End If
        If Not umaCarta_Porte.Servico_Ficha.DAC AndAlso
            umaCarta_Porte.Pedido_Documento Then
            Throw New Exception("O serviço não permite assinatura de documentos.")
        End If
        If Not umaCarta_Porte.Servico_Ficha.Seguro AndAlso umaCarta_Porte.Seguro Then
            Throw New Exception("O serviço não permite seguro.")
        End If

        ' The client's service list is only enforced when no explicit billing service is set; an
        ' explicit ServicoFaturacao skips this check.
        If String.IsNullOrEmpty(umaCarta_Porte.ServicoFaturacao) AndAlso servicoValido = 0 Then
            Throw New Exception("Tem de selecionar um serviço de faturação disponível para o cliente!")
        End If

        ' Scheduling and collection fields the service does not support are cleared, so stale
        ' dates or counts from another service are not kept.
        If Not umaCarta_Porte.Servico_Ficha.Recolha_Entrega Then
            umaCarta_Porte.Recolha_Entrega = False
            umaCarta_Porte.Recolha_Pacotes = 0
        End If

        If Not umaCarta_Porte.Servico_Ficha.AgendamentoEntrega Then
            umaCarta_Porte.DataEntregaInicial = Nothing
            umaCarta_Porte.DataEntregaFinal = Nothing
        End If

        If Not umaCarta_Porte.Servico_Ficha.AgendamentoRecolha Then
            umaCarta_Porte.CartaPorteRecolha = False
            umaCarta_Porte.Data_Recolha = Nothing
            umaCarta_Porte.DataRecolhaFinal = Nothing
            umaCarta_Porte.DataRecolhaInicial2 = Nothing
            umaCarta_Porte.DataRecolhaFinal2 = Nothing
        End If

        If Not umaCarta_Porte.Servico_Ficha.CobrancaDinheiro Then
            umaCarta_Porte.CobrancaDinheiro = False
        End If

        ' Only two carriers get account data: "TRANS" copies the client's account code, "CTTEX"
        ' loads the client's CTTExpresso account; any other company is left unchanged.
        Select Case umaCarta_Porte.Empresa_Externa.ToUpper
            Case "TRANS"
                umaCarta_Porte.TalnoNixAccountCode = umcliente.TalnoNixConta

            Case "CTTEX"
                Dim CTTExpressoconta As ContaCTTExpresso = CTTExpresso.FichaCach(umcliente.CTTExpressoConta)

                If CTTExpressoconta IsNot Nothing Then
                    umaCarta_Porte.CTTExpressoAuthenticationID = CTTExpressoconta.AuthenticationID
                    umaCarta_Porte.CTTExpressoClientId = CTTExpressoconta.ClientId
                    umaCarta_Porte.CTTExpressoContractId = CTTExpressoconta.ContractId
                    umaCarta_Porte.CTTExpressoUserId = CTTExpressoconta.UserID
                Else
                    ' When the account is not found, only the authentication and user ids are
                    ' cleared; ClientId and ContractId keep their previous values.
                    umaCarta_Porte.CTTExpressoAuthenticationID = Nothing
                    umaCarta_Porte.CTTExpressoUserId = Nothing
                End If
        End Select

        ' An unset destination branch defaults to the client's branch.
        If String.IsNullOrEmpty(umaCarta_Porte.FilialDestino) Then
            umaCarta_Porte.FilialDestino = umcliente.Filial
        End If
    End Sub

    ''' <summary>
    ''' Pacotes must be non-null. The loop throws as soon as a package has any violation, so only
    ''' the first bad package is reported, and the per-waybill totals are checked only when every
    ''' package passes.
    ''' </summary>
    Public Shared Sub ValidarCartaPortePacotes(ByRef umaCarta_Porte As clsCartas_Porte)
        If umaCarta_Porte.Servico_Ficha Is Nothing Then
            Throw New Exception("Serviço Inválido.")
        End If
        Dim message As String = ""

        Dim servico = umaCarta_Porte.Servico_Ficha

        ' Too many packages skips all per-package checks.
        If umaCarta_Porte.Pacotes.Count > servico.N_Volumes_MAX Then
            message += "Este serviço não permite ter mais de " & servico.N_Volumes_MAX & " volumes " & vbNewLine
        Else

            Dim Volumetria As Decimal = 0
            Dim perimetro As Decimal = 0

            Dim PesoTotal As Decimal = 0
            Dim VolumetriaTotal As Decimal = 0
            Dim perimetroTotal As Decimal = 0

            Dim volume As Integer = 0

            For Each umPacote In umaCarta_Porte.Pacotes

                volume += 1


                ' Volume is the product of the three dimensions, rounded to 2 places, and PesoV is
                ' that volume times the service's Conversao factor, e.g. 40x30x20 = 24000, times
                ' 0.0002 = 4.8.
                Volumetria = umPacote.Altura * umPacote.Largura * umPacote.Comprimento
                Volumetria = Math.Round(Volumetria, 2)

                ' Peso volumetrico 
                umPacote.PesoV = Volumetria * servico.Conversao

                If umPacote.Peso > servico.Peso_Max Then
                    message += $"Excedeu o limite de Kgs ({servico.Peso_Max}) no volume {volume}{vbNewLine}"
                End If
                ' Volumetric weight is compared with Peso_Max only for the service "femastdcaixa";
                ' other services check the real weight only.
                If umaCarta_Porte.Servico.ToLower = "femastdcaixa" AndAlso umPacote.PesoV > servico.Peso_Max Then
                    message += $"O peso volumétrico excedeu o limite de Kgs ({servico.Peso_Max}) no volume {volume}{vbNewLine}"
                End If
                If Volumetria > servico.Volumetria_MAX Then
                    message += $"Excedeu o limite de volumetria ({servico.Volumetria_MAX}) no volume {volume}{vbNewLine}"
                End If
                If umPacote.Largura > servico.Largura_MAX Then
                    message += $"Excedeu a largura máxima ({servico.Largura_MAX}) no volume {volume}{vbNewLine}"
                End If
                If umPacote.Comprimento > servico.Comprimento_MAX Then
                    message += $"Excedeu a comprimento máximo ({servico.Comprimento_MAX}) no volume {volume}{vbNewLine}"
                End If
                If umPacote.Altura > servico.Altura_MAX Then
                    message += $"Excedeu a altura máxima ({servico.Altura_MAX}) no volume {volume}{vbNewLine}"
                End If

                ' SomaArestas compares the sum of the three sides, and the other formula compares
                ' twice (height + width) plus length, e.g. height 20, width 30, length 40 gives 90
                ' and 140.
                If servico.PerimetroFormulaCalculo = PerimetroFormulasCalculo.SomaArestas Then
                    If umPacote.Altura + umPacote.Comprimento + umPacote.Largura > servico.Perimetro Then
                        message += $"Excedeu o perimetro máximo ({servico.Perimetro}) no volume {volume}{vbNewLine}"
                    End If
                End If

                If servico.PerimetroFormulaCalculo = PerimetroFormulasCalculo.BicosAmplitudeComprimentos Then
                    If ((umPacote.Altura + umPacote.Largura) * 2 + umPacote.Comprimento) > servico.Perimetro Then
                        message += $"Excedeu o perimetro máximo ({servico.Perimetro}) no volume {volume}{vbNewLine}"
                    End If
                End If
                ' Services with ForcaMedidas require every dimension to be positive; otherwise
                ' zero dimensions are allowed.
                If umaCarta_Porte.Servico_Ficha.ForcaMedidas AndAlso (umPacote.Comprimento <= 0 OrElse umPacote.Largura <= 0 OrElse umPacote.Altura <= 0) Then
                    message += $"As medidas do volume {volume} são inválidas{vbNewLine}"
                End If
                ' Each package needs a positive weight regardless of package type, including
                ' envelopes.
                If umPacote.Peso <= 0 Then
                    message += $"O peso do volume {volume} é inválido {vbNewLine}"
                End If

                If servico.PerimetroFormulaCalculo = PerimetroFormulasCalculo.SomaArestas Then
                    perimetro += umPacote.Altura + umPacote.Comprimento + umPacote.Largura
                Else
                    perimetro += (umPacote.Altura + umPacote.Largura) * 2 + umPacote.Comprimento
                End If


                ' Running totals are rounded after each addition, so they are checked at 2 decimal
                ' places.
                PesoTotal = PesoTotal + umPacote.Peso
                PesoTotal = Math.Round(PesoTotal, 2)

                VolumetriaTotal += Volumetria
                VolumetriaTotal = Math.Round(VolumetriaTotal, 2)

                perimetroTotal = perimetroTotal + perimetro
                perimetroTotal = Math.Round(perimetroTotal, 2)

                ' Alterado regras para que o sistema mo deixe adicionar o volume
                ' Adicionadas nas validacoes ao guardar e inavalido

                If Not String.IsNullOrEmpty(message) Then
                    Throw New Exception(message)
                End If
            Next

            ' Per-waybill limits on total weight and total volume, separate from the per-package
            ' limits above.
            If PesoTotal > servico.Peso_Max_CP Then
                message += "Excedeu o limite de Kgs (" & servico.Peso_Max_CP & ") permitidos por cartas de porte neste serviço divida os volumes por 2 ou mais cartas de porte!" & vbNewLine
            End If
            If VolumetriaTotal > servico.Volumetria_Max_CP Then
                message += "Excedeu o limite de volumetria (" & servico.Volumetria_Max_CP & ") permitidos por cartas de porte neste serviço divida os volumes por 2 ou mais cartas de porte!" & vbNewLine
            End If
        End If

        If Not String.IsNullOrEmpty(message) Then
            Throw New Exception(message)
        End If

    End Sub

    ''' <summary>
    ''' Both postal codes are looked up first, but the destination is checked first, so if both are
    ''' unknown only the destination error is raised.
    ''' </summary>
    Public Shared Sub ValidarCodigoPostal(ByRef umaCarta_Porte As clsCartas_Porte)
        Dim dt_cp_d As DataTable = Nothing
        Dim dt_cp_o As DataTable = Nothing

        dt_cp_d = BLL.bllCodigos_Postais.Ver_Codigos_Postais(umaCarta_Porte.PaisDestinatario, umaCarta_Porte.CodigoPostalDestinatario)
        dt_cp_o = BLL.bllCodigos_Postais.Ver_Codigos_Postais(umaCarta_Porte.PaisRemetente, umaCarta_Porte.CodigoPostalRemetente)

        ' Valida se o CP de destino existe.
        If dt_cp_d.Rows.Count = 0 Then
            Throw New Exception("Validar o código postal de destino!")
        End If

        ' Valida se o CP de origem existe.
        If dt_cp_o.Rows.Count = 0 Then
            Throw New Exception("Validar o código postal de origem!")
        End If

    End Sub


End Class
