' Sends a waybill (clsCartas_Porte) to one of several external carrier integrations and stores
' what the carrier returns. Each private Inserir routine first checks or fills in carrier-specific
' fields. It then gives the waybill a series and number through getNextNumber when Serie is empty,
' and calls the integration with the caller's Operacao callback. Results are saved either as label
' rows through Inserir_Etiquetas or as per-package updates through the matching dalCartas_Porte
' Alterar method. Numbering must come before the integration call, because the call and every
' later database write use Serie and Carta_Porte. The InserirUPS routine also chooses the billing
' and customs-duty accounts, and it changes both the waybill and the user object it is given.
Imports BLL.bllUtilizadores
Imports Classes
Imports DAL
Imports Integration.Fornecedores

Partial Public Class bllCartas_Porte
    Inherits bllBase

#Region "Insert"


#Region "Tipsa"

    ''' <summary>
    ''' Needs a user carrying an agency code. The agency and client codes are copied from the user
    ''' onto the waybill before the integration call.
    ''' </summary>
    Private Shared Sub InserirTipsa(umaCarta_Porte As clsCartas_Porte, Operacao As Action, umUtilizador As clsUtilizadores)
        If umUtilizador Is Nothing Then Throw New Exception("O cliente não foi encontrado!")

        If String.IsNullOrEmpty(umUtilizador.AgenciaTipsa) Then
            Throw New Exception("Código da agência não definido!")
        End If

        ' Numbering happens only after the user and agency checks pass, so a rejected call never
        ' reaches getNextNumber.
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then bllCartas_Porte.getNextNumber(umaCarta_Porte)
        umaCarta_Porte.AgenciaTipsa = umUtilizador.AgenciaTipsa
        umaCarta_Porte.CodigoClienteTipsa = umUtilizador.CodigoClienteTipsa

        ' The integration gets Operacao wrapped in a lambda. A Nothing table means nothing is
        ' recorded locally: no external data and no labels.
        Using dt As DataTable = Tipsa.Client.Inserir_Carta_Porte(umaCarta_Porte, Sub()
                                                                                     Operacao()
                                                                                 End Sub)
            If dt IsNot Nothing Then
                ' Saves the external company, external waybill number and external service, which
                ' the waybill carries after the integration call.
                Alterar_Carta_Porte_Empresa_Ext(umaCarta_Porte.Serie, umaCarta_Porte.Carta_Porte, umaCarta_Porte.Empresa_Externa, umaCarta_Porte.Num_Carta_Porte_Ext, umaCarta_Porte.Servico_Ext)

                Dim Etiquetas As New List(Of clsEtiqueta)
                ' Cria as etiquetas
                For Each row As DataRow In dt.Rows

                    ' Each returned row becomes one label. Its ID column must fit in a Short, and
                    ' the waybill ID must convert to a Guid. The label image is left empty for
                    ' this carrier.
                    Etiquetas.Add(New clsEtiqueta With {
                        .Carta_Porte = New Guid(umaCarta_Porte.ID),
                        .Pacote = CShort(row("ID")),
                        .Etiqueta = "",
                        .Carta_Porte_Ext = CStr(row("CartaPorte")),
                        .Tipo = TipoEtiqueta.Normal
                    })

                Next

                ' The data-access instance is kept in adp_aux and all labels are written in one
                ' Inserir_Etiquetas call.
                adp_aux = dalCartas_Porte.GetInstance()
                adp_aux.Inserir_Etiquetas(Etiquetas)
            End If
        End Using
    End Sub

#End Region

#Region "Ontime"

    ''' <summary>
    ''' No returned table is used here. After the integration call, each package on the waybill is
    ''' marked in the database by series, waybill number and package ID.
    ''' </summary>
    Private Shared Sub InserirOntime(umaCarta_Porte As clsCartas_Porte, Operacao As Action)
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then bllCartas_Porte.getNextNumber(umaCarta_Porte)

        Ontime.DocumentarEnvios.Inserir(umaCarta_Porte, Sub() Operacao())

        For Each pacote As clsCP_Pacotes In umaCarta_Porte.Pacotes
            ' One update per package, so a waybill with no packages gets no updates.
            dalCartas_Porte.GetInstance.Alterar_Ontime(umaCarta_Porte.Serie, CStr(umaCarta_Porte.Carta_Porte), CInt(pacote.Id_Pacote))
        Next
    End Sub

#End Region

#Region "CTT Expresso"

    ''' <summary>
    ''' All four credentials must be present on the waybill before anything else is touched.
    ''' Otherwise the call fails with a message naming the missing one.
    ''' </summary>
    Private Shared Sub InserirCTTExpresso(umaCarta_Porte As clsCartas_Porte, Operacao As Action)
        If Not umaCarta_Porte.CTTExpressoAuthenticationID.HasValue Then Throw New Exception("Código de autenticação não definido!")
        If String.IsNullOrEmpty(umaCarta_Porte.CTTExpressoClientId) Then Throw New Exception("Código de cliente não definido!")
        If String.IsNullOrEmpty(umaCarta_Porte.CTTExpressoContractId) Then Throw New Exception("Código do contrato não definido!")
        If Not umaCarta_Porte.CTTExpressoUserId.HasValue Then Throw New Exception("Código do utilizador não definido!")
        ' Servico must not be Nothing here, since ToLower is called on it. The comparison ignores
        ' case, so "FemaCargaVol" and "femacargavol" both replace the client ID, the contract ID
        ' and the billing service.
        If umaCarta_Porte.Servico.ToLower() = "femacargavol" Then
            umaCarta_Porte.CTTExpressoClientId = "YOUR_CTT_CLIENT_ID"
            umaCarta_Porte.CTTExpressoContractId = "YOUR_CTT_CONTRACT_ID"
            umaCarta_Porte.ServicoFaturacao = "FemaCargaVol"
        End If
        If umaCarta_Porte.Servico.ToLower() = "femacargaplt" Then
            umaCarta_Porte.CTTExpressoClientId = "YOUR_CTT_CLIENT_ID"
            umaCarta_Porte.CTTExpressoContractId = "YOUR_CTT_CONTRACT_ID"
            umaCarta_Porte.ServicoFaturacao = "FemaCargaPLT"
        End If
        ' Only the value "1" switches on cash collection. Any other value leaves CobrancaDinheiro
        ' as it was.
        If umaCarta_Porte.Contra_Reembolso = "1" Then
            umaCarta_Porte.CobrancaDinheiro = "1"
        End If
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then bllCartas_Porte.getNextNumber(umaCarta_Porte)

        ' Same label handling as InserirTipsa, but no external-company update is made before the
        ' labels are written.
        Using dt As DataTable = Integration.Fornecedores.CTTExpresso.CTTExpressoHelper.Inserir(umaCarta_Porte, Sub() Operacao())

            If dt IsNot Nothing Then
                ' Cria as etiquetas
                Dim Etiquetas As New List(Of clsEtiqueta)

                For Each row As DataRow In dt.Rows

                    Etiquetas.Add(New clsEtiqueta With {
                        .Carta_Porte = New Guid(umaCarta_Porte.ID),
                        .Pacote = CShort(row("ID")),
                        .Etiqueta = "",
                        .Carta_Porte_Ext = CStr(row("CartaPorte")),
                        .Tipo = TipoEtiqueta.Normal
                    })

                Next

                adp_aux = dalCartas_Porte.GetInstance()
                adp_aux.Inserir_Etiquetas(Etiquetas)
            End If
        End Using
    End Sub

#End Region

#Region "SV"

    ''' <summary>
    ''' Mirrors InserirOntime: number the waybill, call the integration, then mark each package
    ''' through Alterar_SV.
    ''' </summary>
    Private Shared Sub InserirSV(umaCarta_Porte As clsCartas_Porte, Operacao As Action)
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then bllCartas_Porte.getNextNumber(umaCarta_Porte)

        SV.DocumentarEnvios.Inserir(umaCarta_Porte, Sub() Operacao())

        For Each pacote As clsCP_Pacotes In umaCarta_Porte.Pacotes
            dalCartas_Porte.GetInstance.Alterar_SV(umaCarta_Porte.Serie, CStr(umaCarta_Porte.Carta_Porte), CInt(pacote.Id_Pacote))
        Next
    End Sub

#End Region

#Region "Correos"
    ''' <summary>
    ''' The returned table is only disposed. Each package's BarCode, as it stands after the
    ''' integration call, is written with its series, number and package ID.
    ''' </summary>
    Private Shared Sub InserirCorreos(umaCarta_Porte As clsCartas_Porte, Operacao As Action)
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then bllCartas_Porte.getNextNumber(umaCarta_Porte)

        Using dt As DataTable = Correos.CorreosHelper.Inserir(umaCarta_Porte, Sub() Operacao())
            For Each pacote As clsCP_Pacotes In umaCarta_Porte.Pacotes
                dalCartas_Porte.GetInstance.Alterar_Correos(umaCarta_Porte.Serie, CStr(umaCarta_Porte.Carta_Porte), pacote.BarCode, CInt(pacote.Id_Pacote))
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Writes one package's barcode directly, using the same data-access call as the loop in
    ''' InserirCorreos.
    ''' </summary>
    Public Shared Sub AlterarCorreos(id_pacote As Integer, carta_porte As String, serie As String, barcode As String)
        dalCartas_Porte.GetInstance.Alterar_Correos(serie, carta_porte, barcode, id_pacote)
    End Sub

#End Region

    ''' <summary>
    ''' Picks the account to ship from, the billing account and the customs-duty account, then
    ''' creates the shipment and stores its labels. Etiqueta is passed through to the integration.
    ''' </summary>
    Private Shared Sub InserirUPS(umaCarta_Porte As clsCartas_Porte, Operacao As Action, umUtilizador As clsUtilizadores, Etiqueta As TipoEtiqueta)
        If umUtilizador Is Nothing Then Throw New Exception("O cliente não foi encontrado!")
        ' A Spanish destination whose postal code is found by CodigoPostalIC has its country
        ' changed to "IC" before any account logic runs.
        If umaCarta_Porte.PaisDestinatario = "ES" Then
            Dim result = bllServicos.CodigoPostalIC(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.PaisDestinatario)
            If result IsNot Nothing Then
                umaCarta_Porte.PaisDestinatario = "IC"
            End If
        End If

        ' A user with no shipping account skips the integration entirely. Only Operacao runs, and
        ' no number or labels are produced.
        If String.IsNullOrEmpty(umUtilizador.UPS_Conta) Then
            Operacao.Invoke()
            Return
        End If

        ' Applies only to recipient-paid shipments sent from PT on one specific user account. It
        ' compares the chargeable weight under two accounts.
        If umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Destinatário And umUtilizador.UPS_Conta = "1A559W" Then
            If umaCarta_Porte.PaisRemetente = "PT" Then
                Dim fator_conversao_1A559W = bllServicos.VolumetriaContasUPS(umaCarta_Porte.Servico, "1A559W")
                Dim fator_conversao_Y6W565 = bllServicos.VolumetriaContasUPS(umaCarta_Porte.Servico, "Y6W565")
                Dim kg_vol_1A559W As Double = 0
                Dim kg_vol_Y6W565 As Double = 0
                Dim peso_max As Double

                For Each pacote As clsCP_Pacotes In umaCarta_Porte.Pacotes
                    ' A package's chargeable weight is the larger of its actual weight and its
                    ' volume times the account's factor. Example: 50x40x30 with factor 0.0002
                    ' gives 12; against a weight of 10, 12 counts.
                    Dim vol As Double = pacote.Comprimento * pacote.Largura * pacote.Altura * fator_conversao_1A559W
                    peso_max = Math.Max(Convert.ToDouble(pacote.Peso), vol)
                    kg_vol_1A559W += peso_max
                Next

                For Each pacote As clsCP_Pacotes In umaCarta_Porte.Pacotes
                    Dim vol As Double = pacote.Comprimento * pacote.Largura * pacote.Altura * fator_conversao_Y6W565
                    peso_max = Math.Max(Convert.ToDouble(pacote.Peso), vol)
                    kg_vol_Y6W565 += peso_max
                Next

                ' Example: totals of 14 and 17 give kg_min 14, kg_max 17 and conta_min set to the
                ' first account. A tie also picks the first account.
                Dim kg_min = Math.Min(kg_vol_1A559W, kg_vol_Y6W565)
                Dim kg_max = Math.Max(kg_vol_1A559W, kg_vol_Y6W565)
                Dim conta_min = If(kg_vol_1A559W <= kg_vol_Y6W565, "1A559W", "Y6W565")
                ' The account returned by UPSContaConversao becomes the third-party account on the
                ' waybill. The freight payer becomes Pago when that result equals the user's own
                ' account, and Terceiros otherwise.
                Dim conta_envio = bllServicos.UPSContaConversao(umaCarta_Porte.PaisRemetente, umaCarta_Porte.PaisDestinatario, umaCarta_Porte.Servico, umaCarta_Porte.CodigoPostalRemetente, umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.Tipo_Pacote, umaCarta_Porte.Empresa_Externa, CDec(kg_min), CDec(kg_max), umaCarta_Porte.Total_Kgs, conta_min)
                If umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Destinatário Then
                    ' This also overwrites UPS_Conta on the caller's user object. That value is
                    ' later passed to InsertAsync as the shipping account.
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = CStr(conta_envio)
                    umaCarta_Porte.PagamentoPortes = If(umaCarta_Porte.ContaTerceiros = "1A559W", PagamentoPortesTipo.Pago, PagamentoPortesTipo.Terceiros)
                ElseIf umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Terceiros Then
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = umaCarta_Porte.ContaTerceiros
                    umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Destinatário
                Else
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = umaCarta_Porte.ContaTerceiros
                    umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Terceiros
                End If
            End If
        End If

        Dim contaFaturacao As New clsContaTerceiros
        Dim contaDespesasAlfandegarias As clsContaTerceiros = Nothing
        ' Matches on account, postal code and country together. The shared account list is
        ' searched first, then the user's own third-party accounts.
        Dim conta = getContasUPS().Where(Function(x) x.Conta = umaCarta_Porte.ContaTerceiros AndAlso x.CodigoPostal = umaCarta_Porte.ContaTerceirosCodigoPostal AndAlso x.Pais = umaCarta_Porte.ContaTerceirosPais).FirstOrDefault()

        If conta Is Nothing Then
            conta = umUtilizador.ContasTerceiros.Where(Function(x) x.Conta = umaCarta_Porte.ContaTerceiros AndAlso x.CodigoPostal = umaCarta_Porte.ContaTerceirosCodigoPostal AndAlso x.Pais = umaCarta_Porte.ContaTerceirosPais).FirstOrDefault()
        End If

        If conta IsNot Nothing Then
            umaCarta_Porte.ContaTerceiros = conta.Conta
            umaCarta_Porte.ContaTerceirosCodigoPostal = conta.CodigoPostal
            umaCarta_Porte.ContaTerceirosPais = conta.Pais
        End If

        ' The billing account is built from the waybill fields as they stand after any lookup.
        ' Each of its three parts must be non-empty, or the call fails before numbering.
        contaFaturacao.Conta = umaCarta_Porte.ContaTerceiros
        contaFaturacao.CodigoPostal = umaCarta_Porte.ContaTerceirosCodigoPostal
        contaFaturacao.Pais = umaCarta_Porte.ContaTerceirosPais

        If String.IsNullOrEmpty(contaFaturacao.Conta) Then Throw New Exception("Tem de especificar a conta de faturação.")
        If String.IsNullOrEmpty(contaFaturacao.CodigoPostal) Then Throw New Exception("Tem de especificar o código postal da conta de faturação.")
        If String.IsNullOrEmpty(contaFaturacao.Pais) Then Throw New Exception("Tem de especificar o país da conta de faturação.")

        ' Customs duties paid by the sender skip this block, so contaDespesasAlfandegarias
        ' reaches InsertAsync as Nothing.
        If Not umaCarta_Porte.PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Remetente Then
            ' Recipient-paid duties are redirected to a shared account. With Y6W565 as the billing
            ' account, duties go to that same account and the payer becomes Remetente. Otherwise
            ' they go to the 1A559W account.
            If umaCarta_Porte.PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Destinatário AndAlso umaCarta_Porte.ContaTerceiros = "Y6W565" Then
                conta = getContasUPS().Where(Function(x) x.Conta = "Y6W565").FirstOrDefault()
                umaCarta_Porte.PagamentoDespesasAlfandegariasConta = conta.Conta
                umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal = conta.CodigoPostal
                umaCarta_Porte.PagamentoDespesasAlfandegariasPais = conta.Pais
                umaCarta_Porte.PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Remetente
            ElseIf umaCarta_Porte.PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Destinatário AndAlso umaCarta_Porte.ContaTerceiros <> "Y6W565" Then
                conta = getContasUPS().Where(Function(x) x.Conta = "1A559W").FirstOrDefault()
                umaCarta_Porte.PagamentoDespesasAlfandegariasConta = conta.Conta
                umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal = conta.CodigoPostal
                umaCarta_Porte.PagamentoDespesasAlfandegariasPais = conta.Pais
            Else
                ' Third-party duties use the same two-step lookup as the billing account.
                conta = getContasUPS().Where(Function(x) x.Conta = umaCarta_Porte.PagamentoDespesasAlfandegariasConta AndAlso x.CodigoPostal = umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal AndAlso x.Pais = umaCarta_Porte.PagamentoDespesasAlfandegariasPais).FirstOrDefault()

                If conta Is Nothing Then
                    conta = umUtilizador.ContasTerceiros.Where(Function(x) x.Conta = umaCarta_Porte.PagamentoDespesasAlfandegariasConta AndAlso x.CodigoPostal = umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal AndAlso x.Pais = umaCarta_Porte.PagamentoDespesasAlfandegariasPais).FirstOrDefault()
                End If

                If conta IsNot Nothing Then
                    umaCarta_Porte.PagamentoDespesasAlfandegariasConta = conta.Conta
                    umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal = conta.CodigoPostal
                    umaCarta_Porte.PagamentoDespesasAlfandegariasPais = conta.Pais
                End If
            End If

            ' Built only when the sender does not pay the duties. It must have an account, a
            ' postal code and a country, just like the billing account.
            contaDespesasAlfandegarias = New clsContaTerceiros
            contaDespesasAlfandegarias.Conta = umaCarta_Porte.PagamentoDespesasAlfandegariasConta
            contaDespesasAlfandegarias.CodigoPostal = umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal
            contaDespesasAlfandegarias.Pais = umaCarta_Porte.PagamentoDespesasAlfandegariasPais

            If String.IsNullOrEmpty(contaDespesasAlfandegarias.Conta) Then Throw New Exception("Tem de especificar a conta de pagamento de taxas alfandegárias.")
            If String.IsNullOrEmpty(contaDespesasAlfandegarias.CodigoPostal) Then Throw New Exception("Tem de especificar o código postal da conta de pagamento de taxas alfandegárias.")
            If String.IsNullOrEmpty(contaDespesasAlfandegarias.Pais) Then Throw New Exception("Tem de especificar o país da conta de pagamento de taxas alfandegárias.")

        End If

        ' Numbering is the last step before the call, after every account check has passed.
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then bllCartas_Porte.getNextNumber(umaCarta_Porte)

        ' The integration receives the possibly replaced shipping account, the billing account and
        ' the duty account, which may be Nothing.
        Using dt As DataTable = UPS.ServiceUPS.InsertAsync(umaCarta_Porte, umUtilizador.UPS_Conta, umaCarta_Porte.Servico_Ext, Sub() Operacao(), contaFaturacao, Etiqueta, contaDespesasAlfandegarias)
            If dt IsNot Nothing Then

                ' Cria as etiquetas
                Dim Etiquetas As New List(Of clsEtiqueta)
                For Each row As DataRow In dt.Rows

                    ' Unlike the other carriers, the label image and label type come from the row.
                    ' The TipoEtiqueta column must convert to a Byte that maps onto the enum.
                    Etiquetas.Add(New clsEtiqueta() With {
                        .Carta_Porte = New Guid(umaCarta_Porte.ID),
                        .Pacote = CShort(row("ID")),
                        .Etiqueta = CStr(row("Imagem")),
                        .Carta_Porte_Ext = CStr(row("CartaPorte")),
                        .Tipo = CType(CByte(row("TipoEtiqueta")), TipoEtiqueta)
                    })

                Next

                adp_aux = dalCartas_Porte.GetInstance()
                adp_aux.Inserir_Etiquetas(Etiquetas)
            End If
        End Using
    End Sub

#End Region


End Class
