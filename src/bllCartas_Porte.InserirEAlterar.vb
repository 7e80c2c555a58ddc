' Inserts and updates waybills. It checks the customer, may reroute the waybill to another carrier
' and service, validates it, and then saves it. InserirManual and Alterar follow the same path:
' load the customer record, apply the service conversions, detect large-retailer recipients, run
' the shared validators, then dispatch on Empresa_Externa. Each carrier-specific method receives
' the local save (InserirCP or AlterarCP) as an Action, so the carrier code decides when that save
' runs. Throughout, ServicoFaturacao keeps the service to bill while Servico and Empresa_Externa
' hold the carrier actually used. InserirEnvialia also records that carrier's labels through the
' shared adp_aux field.
Imports System.Data.SqlClient
Imports Transportes.Global.Common
Imports System.Linq
Imports System.Collections.Generic
Partial Public Class bllCartas_Porte
    Inherits bllBase

    ''' <summary>
    ''' Shared by every call on the class. InserirEnvialia assigns it just before writing labels, so
    ''' it holds whichever DAL instance the most recent call set.
    ''' </summary>
    Private Shared adp_aux As DAL.dalCartas_Porte

    ''' <summary>
    ''' Does nothing when Validar_Carta_Porte returns False. Otherwise it mutates umaCarta_Porte in
    ''' place (Servico, ServicoFaturacao, Empresa_Externa, EmailQuantumView, Servico_Ficha) before
    ''' it is saved. Any failed check is raised as an exception, and nothing is inserted after a
    ''' throw.
    ''' </summary>
    Public Shared Sub InserirManual(ByVal umaCarta_Porte As Classes.clsCartas_Porte, Optional Etiqueta As Classes.TipoEtiqueta = Classes.TipoEtiqueta.Normal)

        If Validar_Carta_Porte(umaCarta_Porte) Then
            ' The customer code and service are matched case-insensitively, and both are
            ' null-checked before ToLower. So "A0076" with "B2C" is also rewritten.
            If Not String.IsNullOrEmpty(umaCarta_Porte.Cliente) AndAlso umaCarta_Porte.Cliente.ToLower = "a0076" AndAlso Not String.IsNullOrEmpty(umaCarta_Porte.Servico) AndAlso umaCarta_Porte.Servico.ToLower = "b2c" Then
                umaCarta_Porte.Servico = "CTT19B2C"
            End If

            'Verificar Cliente
            ' An unknown customer stops the insert here, before any conversion.
            Dim umUtilizador As Classes.clsUtilizadores = bllUtilizadores.FichaCompleta(umaCarta_Porte.Cliente)
            If umUtilizador Is Nothing Then
                Throw New Exception("O cliente da carta de porte não foi encontrado!")
            End If

            'Converter operador do serviço para o interno
            Dim bCodigoPostalRecolha = CodigoPostalRecolha(umaCarta_Porte)
            ' Conversion runs only when ValidarAWBConversaoInterna returns 0.
            ' ConverterServicoRotaES runs after ConverterServico, so it sees the service that
            ' ConverterServico may already have changed. It also needs the customer's Filial to be
            ' "sede".
            If ValidarAWBConversaoInterna(umaCarta_Porte) = 0 Then
                If umUtilizador.ConverterInterno = True AndAlso bCodigoPostalRecolha = True Then
                    ConverterServico(umaCarta_Porte)
                End If
                If umUtilizador.ConverterInterno = True Then
                    If bCodigoPostalRecolha = True Then
                        If umUtilizador.Filial.ToLower = "sede" Then
                            ConverterServicoRotaES(umaCarta_Porte)
                        End If
                    End If
                End If
            End If

            ' Verificar se o destintário final é uma grande superfície -----------------------------
            Dim grandesuperficie As Short = 0
            ' Large-retailer detection only applies to shipments inside Portugal. The flag stays 0
            ' for every other country pair.
            If umaCarta_Porte.PaisRemetente = "PT" AndAlso umaCarta_Porte.PaisDestinatario = "PT" Then
                Dim GrandesSuperficies = {"ALDI ", "ARCOL ", "AUCHAN", "BOM DIA", "CENTRO DISTRIB", "CODELPOR", "CONFORAMA", "CONTINENTE", "CNT", "DEBORLA", "DIA PORTUGAL", "LECLERC", "EL CORTE", "ENTREPOSTO", "EPIBRICO", "ESPAÇO CASA", "FNAC", "GISLOTICA", "HIPERMERCADO", "IKEA", "INTERMARCH", "JUMBO", "LEROY ", "LIDL", "MEDIA MARKET", "MEDIRM", "MERCADONA", "MODELO", "MODIS", "PAO DE ACUCAR", "PÃO DE AÇUCAR", "PÃO DE AÇÚCAR", "PINGO DOCE", "PORTUGALIA", "DIO POPULAR", "RECHEIO CASH", "SPORT ZONE", "WORTEN", "WRT"}
                For Each Superficie In GrandesSuperficies
                    Console.Write(Superficie)
                    Dim testFiltro As String = "*" & Superficie & "*"
                    ' After De Morgan this is a plain OR: a match in Morada1, Morada2, Para or
                    ' NomeDestinatario (all uppercased) sets the flag. Like with "*entry*" is a
                    ' substring test, so "Rua X, Lidl Loja 4" matches "LIDL". Entries with a
                    ' trailing space, such as "ALDI ", need a space after the word. The loop stops
                    ' at the first hit.
                    If Not (Not umaCarta_Porte.Morada1Destinatario.ToUpper Like testFiltro _
                        AndAlso Not umaCarta_Porte.Morada2Destinatario.ToUpper Like testFiltro _
                        AndAlso Not umaCarta_Porte.Para.ToUpper Like testFiltro) _
                    OrElse umaCarta_Porte.NomeDestinatario.ToUpper Like testFiltro Then
                        grandesuperficie = 1
                        Exit For
                    End If
                Next
            End If


            ' Calcular o VolumeTotal dos Pacotes --------------------------------------------------
            Dim volumetria As Decimal = bllServicos.VolumetriaPersonalizadaCliente(umUtilizador.Username, umaCarta_Porte.Servico)
            Dim PacotesCP As New List(Of Classes.clsCP_Pacotes)
            PacotesCP = umaCarta_Porte.Pacotes
            Dim ValidacaoVolumePeso As Short = 0
            Dim VolumeTotal As Decimal = 0

            ' For CTT19MV the volume accumulates across packages and is never reset. With
            ' dimensions 0.5×0.4×0.3 and a factor of 100, each package adds 6. The second package
            ' brings the total to 12 and sets the flag. Any single package with weight of 10 or
            ' more also sets it.
            If umaCarta_Porte.Servico.ToUpper = "CTT19MV" Then

                For Each Pacote As Classes.clsCP_Pacotes In PacotesCP
                    VolumeTotal += Pacote.Comprimento * Pacote.Altura * Pacote.Largura * volumetria
                    If Math.Round(VolumeTotal, 2) >= 10 OrElse Pacote.Peso >= 10 Then
                        ValidacaoVolumePeso = 1
                        Exit For
                    End If
                Next
            End If

            ' For FEMACARGAVOL the limits are strict (>30) and apply to each package on its own,
            ' because VolumeTotal is zeroed at the end of every iteration.
            If umaCarta_Porte.Servico.ToUpper = "FEMACARGAVOL" Then
                For Each Pacote As Classes.clsCP_Pacotes In PacotesCP
                    VolumeTotal += Pacote.Comprimento * Pacote.Altura * Pacote.Largura * volumetria
                    If Math.Round(VolumeTotal, 2) > 30 OrElse Pacote.Peso > 30 Then
                        ValidacaoVolumePeso = 1
                        Exit For
                    End If
                    VolumeTotal = 0
                Next
            End If

            'Não pode conter objectos ou largos, a T88 IBÉRICA é para documentação
            If umaCarta_Porte.Servico.ToUpper = "T88" AndAlso umaCarta_Porte.PaisRemetente.ToUpper = "PT" Then

                ' lado1 is the longest side and lado2 the second longest; when sides tie, the
                ' first matching branch picks the larger of the remaining two. A package passes
                ' only if it weighs under 25, lado1 < 1, lado2 < 0.76, it is not ROLO or PLT, and
                ' length + 2·width + 2·height < 3. For example, 0.9×0.5×0.4 weighing 10 gives
                ' 0.9+1.0+0.8 = 2.7 and passes.
                For Each Pacote As Classes.clsCP_Pacotes In PacotesCP
                    Dim lado1 As Decimal = Math.Max(Pacote.Comprimento, Math.Max(Pacote.Altura, Pacote.Largura))
                    Dim lado2 As Decimal
                    If lado1 = Pacote.Comprimento Then
                        lado2 = Math.Max(Pacote.Altura, Pacote.Largura)
                    ElseIf lado1 = Pacote.Altura Then
                        lado2 = Math.Max(Pacote.Comprimento, Pacote.Largura)
                    Else
                        lado2 = Math.Max(Pacote.Comprimento, Pacote.Altura)
                    End If

                    If Not ((Pacote.Peso < 25) AndAlso (Math.Round(lado1, 2) < 1) AndAlso (Convert.ToDouble(Math.Round(lado2, 2)) < 0.76) AndAlso (Not Pacote.Tipo_Pacote.ToUpper = "ROLO") AndAlso (Not Pacote.Tipo_Pacote.ToUpper = "PLT")) OrElse Not (Pacote.Comprimento + (2 * Pacote.Largura) + (2 * Pacote.Altura) < 3) Then
                        ValidacaoVolumePeso = 1
                        Exit For
                    End If

                Next
            End If


            'Validar mudança de serviço
            Dim OperadorServico = bllServicos.Ficha(umaCarta_Porte.Servico).Empresa
            Dim ServicoOrigem = umaCarta_Porte.Servico

            ' When the customer blocks service changes, all national rerouting below is skipped
            ' and the waybill keeps its service.
            If umUtilizador.BloquearAlteracaoServico = False Then
                If OperadorServico.ToUpper = "NAUTI" AndAlso umaCarta_Porte.PaisDestinatario.ToUpper = "PT" AndAlso umaCarta_Porte.CodigoPostalDestinatario.StartsWith("5") Then
                    ' Pallets, or a large-retailer recipient, skip the CTTEX route and go straight
                    ' to ONTIM in the Else branch.
                    If grandesuperficie = 0 AndAlso Not umaCarta_Porte.Tipo_Pacote.ToUpper = "PLT" Then 'NAO DEIXAR PALETES PARA GRANDE SUPERFIE (CARROCINHAS)
                        ' A private recipient ("P") with exactly one package gets the B2C service.
                        ' Everything else gets CTT19MV.
                        If umaCarta_Porte.Tipo_Destinatario = "P" AndAlso umaCarta_Porte.Total_Pacotes = 1 Then
                            umaCarta_Porte.ServicoFaturacao = ServicoOrigem
                            umaCarta_Porte.Empresa_Externa = "CTTEX"
                            umaCarta_Porte.Servico = "CTT19B2C"
                        Else
                            umaCarta_Porte.ServicoFaturacao = ServicoOrigem
                            umaCarta_Porte.Empresa_Externa = "CTTEX"
                            umaCarta_Porte.Servico = "CTT19MV"
                        End If

                        ' Verificar se o Utilizador tem restrições Regras Conversao AUtomática Nacional CTTEX
                        If umaCarta_Porte.Empresa_Externa.ToUpper = "CTTEX" AndAlso ValidarCartaPorteRegrasConversaoAutomaticaNacional(umaCarta_Porte) = 1 Then
                            umaCarta_Porte.ServicoFaturacao = ServicoOrigem
                            umaCarta_Porte.Empresa_Externa = "envia"
                            umaCarta_Porte.Servico = "EnvPT24"
                        End If
                        ' Se não for da Rede Capilar vai para ONTIME
                        If ValidarCartaPorteRegrasConversaoAutomaticaNacional(umaCarta_Porte) = 1 Then

                            umaCarta_Porte.ServicoFaturacao = ServicoOrigem
                            umaCarta_Porte.Empresa_Externa = "ONTIM"
                            If umaCarta_Porte.Tipo_Pacote.ToUpper = "PLT" Then

                                umaCarta_Porte.Servico = "BrarotraPTXXLPAL"
                            Else

                                umaCarta_Porte.Servico = "BrarotraPTXXL"
                            End If
                        End If

                    Else 'FORÇAR PARA A ONTIME

                        umaCarta_Porte.ServicoFaturacao = ServicoOrigem
                        umaCarta_Porte.Empresa_Externa = "ONTIM"
                        If umaCarta_Porte.Tipo_Pacote.ToUpper = "PLT" Then

                            umaCarta_Porte.Servico = "BrarotraPTXXLPAL"
                        Else

                            umaCarta_Porte.Servico = "BrarotraPTXXL"
                        End If
                    End If
                Else
                    ' Outside the NAUTI case, FEMANEXP is converted without checking the
                    ' large-retailer flag. Such a waybill becomes CTTEX here and is then rejected
                    ' by the large-retailer check further down.
                    If umaCarta_Porte.Servico.ToUpper = "FEMANEXP" Then
                        If umaCarta_Porte.Tipo_Destinatario = "P" AndAlso umaCarta_Porte.Total_Pacotes = 1 Then
                            umaCarta_Porte.ServicoFaturacao = umaCarta_Porte.Servico
                            umaCarta_Porte.Empresa_Externa = "CTTEX"
                            umaCarta_Porte.Servico = "CTT19B2C"
                        Else
                            umaCarta_Porte.ServicoFaturacao = umaCarta_Porte.Servico
                            umaCarta_Porte.Empresa_Externa = "CTTEX"
                            umaCarta_Porte.Servico = "CTT19MV"
                        End If
                        ' Verificar se o Utilizador tem restrições Regras Conversao AUtomática Nacional CTTEX
                        If umaCarta_Porte.Empresa_Externa.ToUpper = "CTTEX" AndAlso ValidarCartaPorteRegrasConversaoAutomaticaNacional(umaCarta_Porte) = 1 Then
                            ' On the FEMANEXP path the billing service becomes "BrarotraNExp", not
                            ' the original FEMANEXP kept on the CTTEX step.
                            umaCarta_Porte.ServicoFaturacao = "BrarotraNExp"
                            umaCarta_Porte.Empresa_Externa = "envia"
                            umaCarta_Porte.Servico = "EnvPT24"
                        End If
                        ' Não existe a regra conversao NACIONAL Envia para ONTIME

                        If umaCarta_Porte.Empresa_Externa.ToUpper = "ENVIA" AndAlso ValidarCartaPorteRegrasConversaoAutomaticaNacional(umaCarta_Porte) = 1 Then
                            umaCarta_Porte.ServicoFaturacao = "BrarotraNExp"
                            umaCarta_Porte.Empresa_Externa = "ONTIM"
                            umaCarta_Porte.Servico = "BrarotraPTXXL"
                        End If
                    End If
                    ' This is independent of the FEMANEXP block. A converted waybill no longer has
                    ' FEMACARGAVOL as its service, so at most one of the two applies. Here the
                    ' CTTEX → envia → NAUTI chain re-checks the rules after each step.
                    If umUtilizador.ConverterNacional = True Then

                        If umaCarta_Porte.Servico.ToUpper = "FEMACARGAVOL" AndAlso grandesuperficie = 0 Then
                            If umaCarta_Porte.Tipo_Destinatario = "P" AndAlso umaCarta_Porte.Total_Pacotes = 1 Then
                                umaCarta_Porte.ServicoFaturacao = umaCarta_Porte.Servico
                                umaCarta_Porte.Empresa_Externa = "CTTEX"
                                umaCarta_Porte.Servico = "CTT19B2C"
                            Else
                                umaCarta_Porte.ServicoFaturacao = umaCarta_Porte.Servico
                                umaCarta_Porte.Empresa_Externa = "CTTEX"
                                umaCarta_Porte.Servico = "CTT19MV"
                            End If
                            ' Verificar se o Utilizador tem restrições Regras Conversao AUtomática Nacional CTTEX
                            If umaCarta_Porte.Empresa_Externa.ToUpper = "CTTEX" AndAlso ValidarCartaPorteRegrasConversaoAutomaticaNacional(umaCarta_Porte) = 1 Then
                                umaCarta_Porte.ServicoFaturacao = "BrarotraCargaVol"
                                umaCarta_Porte.Empresa_Externa = "envia"
                                umaCarta_Porte.Servico = "EnvPT24"
                            End If
                            ' Não existe a regra Conversao NACIONAL Envia para NAUTI

                            If umaCarta_Porte.Empresa_Externa.ToUpper = "ENVIA" AndAlso ValidarCartaPorteRegrasConversaoAutomaticaNacional(umaCarta_Porte) = 1 Then
                                ' Billing is cleared when falling back to NAUTI, so the waybill
                                ' bills as BrarotraCargaVol itself.
                                umaCarta_Porte.ServicoFaturacao = ""
                                umaCarta_Porte.Empresa_Externa = "NAUTI"
                                umaCarta_Porte.Servico = "BrarotraCargaVol"
                            End If
                        End If

                    End If

                End If
            End If

            'Verificar se tem restrições
            Dim CountRestricao = 1
            ' CountRestricao is 1 only when getSeServicoZona accepts the current service for these
            ' countries and postcodes.
            Dim seServicoZona = DAL.dalCartas_Porte.GetInstance().getSeServicoZona(umaCarta_Porte.Servico, umaCarta_Porte.PaisDestinatario, umaCarta_Porte.PaisRemetente, umaCarta_Porte.CodigoPostalRemetente, umaCarta_Porte.CodigoPostalDestinatario)

            If seServicoZona = False Then
                CountRestricao = 0
            End If

            ' Spain conversion needs all of these: the customer flag, PT → ES, a service other
            ' than FEMASTANDARD, no volume or weight flag from the earlier checks, an accepted
            ' zone, and a recipient type of "E". The volume and weight flag was computed on the
            ' service as it was before the national rerouting.
            If umUtilizador.ConverterEspanha AndAlso umaCarta_Porte.PaisDestinatario = "ES" AndAlso umaCarta_Porte.PaisRemetente.ToUpper = "PT" AndAlso umaCarta_Porte.Servico.ToUpper <> "FEMASTANDARD" AndAlso ValidacaoVolumePeso = 0 AndAlso CountRestricao = 1 AndAlso umaCarta_Porte.Tipo_Destinatario.ToUpper() = "E" Then
                ' Only applies when the collection postcode is the customer's registered postcode.
                If umaCarta_Porte.CodigoPostalRemetente = umUtilizador.Codigo_Postal Then

                    If umaCarta_Porte.Servico.ToUpper = "T88" Then
                        umaCarta_Porte.ServicoFaturacao = umaCarta_Porte.Servico
                        umaCarta_Porte.Empresa_Externa = "UPS"
                        umaCarta_Porte.Servico = "BrarotraStandard"
                    End If

                    ' Verificar se o Utilizador tem restrições Regras Conversao Automática Interna REDUR
                    If umaCarta_Porte.Servico.ToUpper = "BRAROTRASTANDARD" AndAlso ValidarCartaPorteRegrasConversaoAutomatica(umaCarta_Porte, umUtilizador) = 1 Then
                        umaCarta_Porte.ServicoFaturacao = ""
                        umaCarta_Porte.Empresa_Externa = "Redur"
                        umaCarta_Porte.Servico = "T88"
                    End If

                End If
            End If


            ' Inserir QuantumView do Cliente no Campo EmailQuantumView
            umaCarta_Porte.EmailQuantumView = umUtilizador.EmailQuantumView

            'Verificar se o serviço é valido para o pais
            umaCarta_Porte.Servico_Ficha = bllServicos.Ficha(umaCarta_Porte.Servico)

            ValidarCartaPorteServico(umaCarta_Porte, umUtilizador)
            ValidarCartaPortePacotes(umaCarta_Porte)

            ' Postcode validation is skipped for UPS routing and for the GRUPAGEM, FEMAPOST and
            ' "CARRO DEDICADO" services.
            If umaCarta_Porte.Empresa_Externa.ToUpper <> "UPS" And umaCarta_Porte.Servico.ToUpper <> "GRUPAGEM" And umaCarta_Porte.Servico.ToUpper <> "FEMAPOST" And umaCarta_Porte.Servico.ToUpper <> "CARRO DEDICADO" Then
                ValidarCodigoPostal(umaCarta_Porte)
            End If

            Call Validar(umaCarta_Porte)

            'Serviço Não permitido para grandes superfícies
            If (umaCarta_Porte.Servico.ToUpper = "FEMANEXP" Or umaCarta_Porte.Empresa_Externa.ToUpper = "CTTEX") And grandesuperficie = 1 Then
                Throw New Exception("O serviço selecionado não está disponível para entregas em grandes superfícies.")
            End If


            ' Each carrier method gets InserirCP as an Action, and whether and when the local
            ' insert happens is up to that method. Only the Case Else path runs
            ' ValidarFilialDestino and ValidarVolumetriaPersonalizada.
            If Not String.IsNullOrEmpty(umaCarta_Porte.Empresa_Externa) Then
                Select Case umaCarta_Porte.Empresa_Externa.ToUpper
                    Case "UPS"
                        InserirUPS(umaCarta_Porte, Sub() InserirCP(umaCarta_Porte), umUtilizador, Etiqueta)
                    Case "ENVIA"
                        InserirEnvialia(umaCarta_Porte, Sub() InserirCP(umaCarta_Porte), umUtilizador)
                    Case "CTTEX"
                        InserirCTTExpresso(umaCarta_Porte, Sub() InserirCP(umaCarta_Porte))
                    Case "CORRE"
                        InserirCorreos(umaCarta_Porte, Sub() InserirCP(umaCarta_Porte))
                    Case "ONTIM"
                        InserirOntime(umaCarta_Porte, Sub() InserirCP(umaCarta_Porte))
                    Case "TIPSA"
                        InserirTipsa(umaCarta_Porte, Sub() InserirCP(umaCarta_Porte), umUtilizador)
                    Case "SV"
                        InserirSV(umaCarta_Porte, Sub() InserirCP(umaCarta_Porte))
                    Case "NAUTI"
                        InserirTransnautica(umaCarta_Porte, Sub() InserirCP(umaCarta_Porte), Etiqueta)
                    Case Else 'Se não encontrar outro fornecedor faz um insert normal
                        ValidarFilialDestino(umaCarta_Porte)
                        InserirCP(umaCarta_Porte)
                        Call ValidarVolumetriaPersonalizada(umaCarta_Porte)
                End Select
            Else
                ' With no external company the waybill is inserted directly, without the
                ' branch-destination or volumetric steps.
                InserirCP(umaCarta_Porte)


            End If
        End If

    End Sub

    ''' <summary>
    ''' Updates a waybill through the same carrier dispatch as the insert. AlterarCP is the local
    ''' save. forcarServico = True keeps the service by skipping ConverterServico.
    ''' </summary>
    Public Shared Sub Alterar(ByVal umaCarta_Porte As Classes.clsCartas_Porte, ByVal Operador As String, Optional Etiqueta As Classes.TipoEtiqueta = Classes.TipoEtiqueta.Normal,
    Optional forcarServico As Boolean = False)

        ' Once the carrier has returned an external number, the waybill is frozen.
        If Not String.IsNullOrEmpty(umaCarta_Porte.Num_Carta_Porte_Ext) Then
            Throw New Exception("A carta de porte não pode ser alterada porque já foi exportada para o operador!")
        End If

        ' Validar_Carta_Porte sets Estado to "Aberta", so the state the waybill came in with is kept.
        Dim EstadoAnterior As String = umaCarta_Porte.Estado
        If Validar_Carta_Porte(umaCarta_Porte) Then
            ' Only open waybills (or with no state) go through conversion and validation. Any other
            ' state is saved directly, with that state.
            If Not String.IsNullOrEmpty(EstadoAnterior) AndAlso EstadoAnterior.ToLower <> "aberta" Then
                umaCarta_Porte.Estado = EstadoAnterior
                AlterarCP(umaCarta_Porte, Operador)
            Else
                ' This lookup has no null check like the one in InserirManual. The insert path
                ' also applies ConverterServicoRotaES and a collection-postcode test, and neither
                ' appears in this path.
                Dim umUtilizador As Classes.clsUtilizadores = bllUtilizadores.FichaCompleta(umaCarta_Porte.Cliente)

                'Converter operador do serviço para o interno
                If ValidarAWBConversaoInterna(umaCarta_Porte) = 0 Then
                    If forcarServico = False AndAlso umUtilizador.ConverterInterno = True Then
                        ConverterServico(umaCarta_Porte)
                    End If
                End If


                ' Validar pesos e medidas
                Dim PacotesBD As New List(Of Classes.clsCP_Pacotes)
                Dim PacotesNew As New List(Of Classes.clsCP_Pacotes)
                ' Packages are compared by position against the stored list. Reordering them, or
                ' changing any weight or dimension, is refused.
                PacotesBD = bllCP_Pacotes.Lista(umaCarta_Porte.Carta_Porte, umaCarta_Porte.Serie)
                PacotesNew = umaCarta_Porte.Pacotes
                If Not PacotesBD.Count = PacotesNew.Count Then
                    Throw New Exception("As listas de pacotes não têm o mesmo número de elementos.")
                End If

                For i As Integer = 0 To PacotesBD.Count - 1
                    Dim PacoteDB As Classes.clsCP_Pacotes = PacotesBD.Item(i)
                    Dim PacoteAlterado As Classes.clsCP_Pacotes = PacotesNew.Item(i)

                    ' The condition is true when any one of weight, length, width or height
                    ' differs for the package at the same index.
                    If Not (PacoteDB.Peso = PacoteAlterado.Peso AndAlso PacoteDB.Comprimento = PacoteAlterado.Comprimento AndAlso PacoteDB.Largura = PacoteAlterado.Largura) OrElse Not PacoteDB.Altura = PacoteAlterado.Altura Then
                        Throw New Exception("Não pode alterar peso ou medidas da carta de porte. Deve auditar a expedição.")
                    End If
                Next

                ' Verificar se o destintário final é uma grande superfície -----------------------------
                Dim grandesuperficie As Short = 0
                ' Unlike the insert, detection here depends on ConverterNacional rather than on PT
                ' → PT. The loop has no Exit For but only ever sets the flag to 1.
                If umUtilizador.ConverterNacional Then
                    Dim GrandesSuperficies = {"ALDI ", "ARCOL ", "AUCHAN", "BOM DIA", "CENTRO DISTRIB", "CODELPOR", "CONFORAMA", "CONTINENTE", "CNT", "DEBORLA", "DIA PORTUGAL", "LECLERC", "EL CORTE", "ENTREPOSTO", "EPIBRICO", "ESPAÇO CASA", "FNAC", "GISLOTICA", "HIPERMERCADO", "IKEA", "INTERMARCH", "JUMBO", "LEROY ", "LIDL", "MEDIA MARKET", "MEDIRM", "MERCADONA", "MODELO", "MODIS", "PAO DE ACUCAR", "PÃO DE AÇUCAR", "PÃO DE AÇÚCAR", "PINGO DOCE", "PORTUGALIA", "DIO POPULAR", "RECHEIO CASH", "SPORT ZONE", "WORTEN", "WRT"}
                    For Each Superficie In GrandesSuperficies
                        Console.Write(Superficie)
                        Dim testFiltro As String = "*" & Superficie & "*"
                        If Not (Not umaCarta_Porte.Morada1Destinatario.ToUpper Like testFiltro _
                        AndAlso Not umaCarta_Porte.Morada2Destinatario.ToUpper Like testFiltro _
                        AndAlso Not umaCarta_Porte.Para.ToUpper Like testFiltro) _
                        OrElse umaCarta_Porte.NomeDestinatario.ToUpper Like testFiltro Then
                            grandesuperficie = 1
                        End If
                    Next
                End If

                ' Serviço Não permitido para grandes superfícies
                If umaCarta_Porte.Servico.ToUpper = "FEMANEXP" And grandesuperficie = 1 Then
                    Throw New Exception("O serviço N - Expresso não está disponível para grandes superfícies.")
                End If

                'Verificar se o servico é válido para o pais
                umaCarta_Porte.Servico_Ficha = bllServicos.Ficha(umaCarta_Porte.Servico)

                ValidarCartaPorteServico(umaCarta_Porte, umUtilizador)
                ValidarCartaPortePacotes(umaCarta_Porte)

                ' Built by concatenation when missing, so Serie "A" and Carta_Porte "123" give
                ' "A123".
                If String.IsNullOrEmpty(umaCarta_Porte.CartaPorte) Then umaCarta_Porte.CartaPorte = umaCarta_Porte.Serie & umaCarta_Porte.Carta_Porte

                Call Validar(umaCarta_Porte)


                ' Same dispatch as InserirManual, with AlterarCP as the save callback. Case Else
                ' saves without ValidarFilialDestino.
                If Not String.IsNullOrEmpty(umaCarta_Porte.Empresa_Externa) Then
                    Select Case umaCarta_Porte.Empresa_Externa.ToUpper
                        Case "UPS"
                            InserirUPS(umaCarta_Porte, Sub() AlterarCP(umaCarta_Porte, Operador), umUtilizador, Etiqueta)
                        Case "ENVIA"
                            InserirEnvialia(umaCarta_Porte, Sub() AlterarCP(umaCarta_Porte, Operador), umUtilizador)
                        Case "CTTEX"
                            InserirCTTExpresso(umaCarta_Porte, Sub() AlterarCP(umaCarta_Porte, Operador))
                        Case "CORRE"
                            InserirCorreos(umaCarta_Porte, Sub() AlterarCP(umaCarta_Porte, Operador))
                        Case "ONTIM"
                            InserirOntime(umaCarta_Porte, Sub() AlterarCP(umaCarta_Porte, Operador))
                        Case "TIPSA"
                            InserirTipsa(umaCarta_Porte, Sub() AlterarCP(umaCarta_Porte, Operador), umUtilizador)
                        Case "SV"
                            InserirSV(umaCarta_Porte, Sub() AlterarCP(umaCarta_Porte, Operador))
                        Case "NAUTI"
                            InserirTransnautica(umaCarta_Porte, Sub() AlterarCP(umaCarta_Porte, Operador), Etiqueta)
                        Case Else 'Se não encontrar outro fornecedor faz um update normal
                            AlterarCP(umaCarta_Porte, Operador)

                    End Select
                Else
                    AlterarCP(umaCarta_Porte, Operador)

                End If
                ' Runs after every update path, including carrier routes and an empty
                ' Empresa_Externa. On insert it runs only in Case Else.
                Call ValidarVolumetriaPersonalizada(umaCarta_Porte)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Needs a customer with an agency code. It throws before any numbering or external call
    ''' otherwise.
    ''' </summary>
    Private Shared Sub InserirEnvialia(ByVal umaCarta_Porte As Classes.clsCartas_Porte, ByVal Operacao As Action, ByVal umUtilizador As Classes.clsUtilizadores)
        If umUtilizador Is Nothing Then Throw New Exception("O cliente não foi encontrado!")
        If String.IsNullOrEmpty(umUtilizador.AgenciaEnvialia) Then Throw New Exception("Código da agência não definido!")

        ' A new waybill gets its number before the external call, so the integration and the label
        ' rows can use Serie, Carta_Porte and ID.
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then getNextNumber(umaCarta_Porte)

        umaCarta_Porte.AgenciaEnvialia = umUtilizador.AgenciaEnvialia
        umaCarta_Porte.CodigoClienteEnvialia = umUtilizador.CodigoClienteEnvialia

        ' The integration receives the waybill and the save callback. When it returns Nothing, no
        ' external data or labels are written here. The Using block disposes the returned table.
        Using Tabela As DataTable = Integration.Fornecedores.Envialia.Client.Inserir_Carta_Porte(umaCarta_Porte, Operacao)
            If Tabela IsNot Nothing Then
                ' Stores the external company, number and service as they are on the object after
                ' the integration call.
                Alterar_Carta_Porte_Empresa_Ext(umaCarta_Porte.Serie, umaCarta_Porte.Carta_Porte, umaCarta_Porte.Empresa_Externa, umaCarta_Porte.Num_Carta_Porte_Ext, umaCarta_Porte.Servico_Ext)
                Dim ListaEtiquetasEnvialia As New List(Of Classes.clsEtiqueta)

                ' One label row per returned row. ID becomes the package number (Int16) and
                ' CartaPorte becomes the external number, with an empty label and type Nenhuma.
                ' New Guid throws a FormatException if umaCarta_Porte.ID is not a valid GUID
                ' string.
                For Each row As DataRow In Tabela.Rows
                    ListaEtiquetasEnvialia.Add(New Classes.clsEtiqueta With {
                            .Carta_Porte = New Guid(umaCarta_Porte.ID),
                            .Pacote = CType(row("ID"), Int16),
                            .Etiqueta = "",
                            .Carta_Porte_Ext = CType(row("CartaPorte"), String),
                            .Tipo = Classes.TipoEtiqueta.Nenhuma})
                Next
                ' All labels for the waybill are written in a single Inserir_Etiquetas call.
                adp_aux = DAL.dalCartas_Porte.GetInstance
                adp_aux.Inserir_Etiquetas(ListaEtiquetasEnvialia)
            End If
        End Using

    End Sub


End Class
