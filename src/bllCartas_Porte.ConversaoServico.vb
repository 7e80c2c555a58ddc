Imports System.Data.SqlClient
Imports DAL.dalCartas_Porte
Imports Classes.clsCartas_Porte
Imports System.Net.Mail
Imports DAL
Imports System.Web
Imports Classes
Imports Transportes.Global.Common
Imports System.ServiceModel

Partial Public Class bllCartas_Porte
    Inherits bllBase


    ''' <summary>
    ''' Função para Validar a Conversão Automatica de Serviço
    ''' </summary>
    ''' <param name="umaCarta_Porte">Carta de Porte Carregada com Cobrança ou Doc... e Serviço</param>
    ''' <returns>Número inteiro; 0 = Sucesso, 1 = Não cumpre as regras de conversão</returns>
    ''' <remarks></remarks>
    Public Shared Function ValidarCartaPorteRegrasConversaoAutomatica(ByRef umaCarta_Porte As Classes.clsCartas_Porte, umcliente As Classes.clsUtilizadores) As Integer
        Dim umservico As Classes.clsServicos
        umservico = bllServicos.Ficha(umaCarta_Porte.Servico)
        Dim seServicoZona As Boolean
        ' The zone check runs first, so a service with no zone for this sender and destination
        ' returns 1 before any postcode or package lookup is made.
        seServicoZona = DAL.dalCartas_Porte.GetInstance().getSeServicoZona(umaCarta_Porte.Servico, umaCarta_Porte.PaisDestinatario, umaCarta_Porte.PaisRemetente, umaCarta_Porte.CodigoPostalRemetente, umaCarta_Porte.CodigoPostalDestinatario)

        'REGRA DE NEGÓCIO 0: Se o Serviço não tiver Zona, não é permitido Conversão Automatica
        If Not seServicoZona Then Return 1

        'REGRA DE NEGÓCIO 1: Não tem Cobrança...
        If umaCarta_Porte.Valor > 0 Then Return 1

        'REGRA DE NEGÓCIO 2: Não tem Documentação associada
        If umaCarta_Porte.Pedido_Documento = True Then Return 1

        'REGRA DE NEGÓCIO 3: O Codigo Postal tem de estar no nosso Âmbito de Atuação
        Dim dtCPostal As DataTable
        dtCPostal = bllCodigos_Postais.Ver_Codigos_Postais(umaCarta_Porte.PaisDestinatario, umaCarta_Porte.CodigoPostalDestinatario)
        Dim dtCPostalRemetente As DataTable
        dtCPostalRemetente = bllCodigos_Postais.Ver_Codigos_Postais(umaCarta_Porte.PaisRemetente, umaCarta_Porte.CodigoPostalRemetente)

        ' An empty result for either postcode means it is outside the covered area, so the waybill
        ' is rejected.
        If dtCPostal.Rows.Count = 0 Then Return 1
        If dtCPostalRemetente.Rows.Count = 0 Then Return 1

        ' A destination in the UPS extended zone, looked up by postcode, city and country, is
        ' never converted automatically.
        Dim zonaextendidaUPS As Boolean = DAL.dalCartas_Porte.GetInstance().getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario,
                                                                                                   umaCarta_Porte.CidadeDestinatario,
                                                                                                   umaCarta_Porte.PaisDestinatario)

        If zonaextendidaUPS Then Return 1

        'REGRA DE NEGÓCIO 4: Nº de Volumes maior do que o Nº Volumes Máximo do Serviço
        If umaCarta_Porte.Pacotes.Count > umservico.N_Volumes_MAX Then Return 1

        'REGRA DE NEGÓCIO 5: O seu peso tem de ser menor que o peso máximo do Serviço
        Dim DPeso As Decimal = 0
        Dim DVolumetria As Decimal = 0
        For Each umpacote As Classes.clsCP_Pacotes In umaCarta_Porte.Pacotes
            'VERIFICA PESO MÁXIMO
            If umpacote.Peso > umservico.Peso_Max Then Return 1
            'VERIFICA LARGURA MÁXIMA
            If umpacote.Largura > umservico.Largura_MAX Then Return 1
            'VERIFICA COMPRIMENTO MÁXIMO
            If umpacote.Comprimento > umservico.Comprimento_MAX Then Return 1
            'VERIFICA ALTURA MÁXIMA
            If umpacote.Altura > umservico.Altura_MAX Then Return 1
            '' VERIFICA PERIMETRO MÁXIMO
            If umservico.PerimetroFormulaCalculo = Classes.PerimetroFormulasCalculo.HDLW Then
                ' HDLW perimeter is twice height plus width, plus length. For example, H 10, W 20
                ' and L 30 give (10+20)*2+30 = 90. Other formulas get no perimeter check here.
                If (((umpacote.Altura + umpacote.Largura) * 2) + umpacote.Comprimento) > umservico.PerimetroMAX Then Return 1
            End If
            'VERIFICAR DIMENSÕES
            If umservico.ForcaMedidas = True Then
                ' Zero or negative dimensions are rejected only when the service sets
                ' ForcaMedidas. Otherwise only the weight must be positive.
                If umpacote.Comprimento <= 0 OrElse umpacote.Largura <= 0 Then Return 1
                If umpacote.Altura <= 0 Then Return 1
            End If
            If umpacote.Peso <= 0 Then Return 1
            'SOMAR PESOS
            DPeso += umpacote.Peso
            ' The running total is rounded to two decimals after each package. For example, 1.005
            ' + 2.004 is stored as 3.01 before the next package is added.
            DPeso = Math.Round(DPeso, 2)
            DVolumetria = (umpacote.Altura * umpacote.Largura * umpacote.Comprimento) + DVolumetria
            DVolumetria = Math.Round(DVolumetria, 2)
        Next

        ' This is the per-waybill weight limit, separate from the per-package Peso_Max checked
        ' inside the loop.
        If DPeso > umservico.Peso_Max_CP Then Return 1
        If DVolumetria > umservico.Volumetria_Max_CP Then Return 1

        Return 0
    End Function

    ''' <summary>
    ''' Função para Validar a Conversão Automatica de Serviço
    ''' </summary>
    ''' <param name="umaCarta_Porte">Carta de Porte Carregada com Cobrança ou Doc... e Serviço</param>
    ''' <returns>Número inteiro; 0 = Sucesso, 1 = Não cumpre as regras de conversão</returns>
    ''' <remarks></remarks>
    Public Shared Function ValidarCartaPorteRegrasConversaoAutomaticaNacional(ByRef umaCarta_Porte As Classes.clsCartas_Porte) As Integer
        Dim umservico As Classes.clsServicos
        ' Unlike the previous check, there is no zone or UPS extended zone test here. A charge or
        ' a document request is allowed when the service supports Cobranca or DAC.
        umservico = bllServicos.Ficha(umaCarta_Porte.Servico)

        'REGRA DE NEGÓCIO 1: Não tem Cobrança...
        If (umaCarta_Porte.Valor > 0) AndAlso (Not umservico.Cobranca) Then Return 1

        'REGRA DE NEGÓCIO 2: Não tem Documentação associada
        If (umaCarta_Porte.Pedido_Documento) AndAlso (Not umservico.DAC) Then Return 1

        'REGRA DE NEGÓCIO 3: O Codigo Postal tem de estar no nosso Âmbito de Atuação
        Dim dtCPostal As DataTable
        dtCPostal = bllCodigos_Postais.Ver_Codigos_Postais(umaCarta_Porte.PaisDestinatario, umaCarta_Porte.CodigoPostalDestinatario)
        Dim dtCPostalRemetente As DataTable
        dtCPostalRemetente = bllCodigos_Postais.Ver_Codigos_Postais(umaCarta_Porte.PaisRemetente, umaCarta_Porte.CodigoPostalRemetente)

        If dtCPostal.Rows.Count = 0 Then Return 1
        If dtCPostalRemetente.Rows.Count = 0 Then Return 1

        'REGRA DE NEGÓCIO 4: Nº de Volumes maior do que o Nº Volumes Máximo do Serviço
        If umaCarta_Porte.Pacotes.Count > umservico.N_Volumes_MAX Then Return 1

        'REGRA DE NEGÓCIO 5: O seu peso tem de ser menor que o peso máximo do Serviço
        Dim DPeso As Decimal = 0
        Dim DVolumetria As Decimal = 0
        For Each umpacote As Classes.clsCP_Pacotes In umaCarta_Porte.Pacotes
            'VERIFICA PESO MÁXIMO
            If umpacote.Peso > umservico.Peso_Max Then Return 1
            'VERIFICA LARGURA MÁXIMA
            If umpacote.Largura > umservico.Largura_MAX Then Return 1
            'VERIFICA COMPRIMENTO MÁXIMO
            If umpacote.Comprimento > umservico.Comprimento_MAX Then Return 1
            'VERIFICA ALTURA MÁXIMA
            If umpacote.Altura > umservico.Altura_MAX Then Return 1
            '' VERIFICA PERIMETRO MÁXIMO
            If umservico.PerimetroFormulaCalculo = Classes.PerimetroFormulasCalculo.HLW Then
                ' HLW perimeter is the plain sum. For example, 10+20+30 = 60.
                If (umpacote.Altura + umpacote.Largura + umpacote.Comprimento) > umservico.PerimetroMAX Then Return 1
            End If
            'VERIFICAR DIMENSÕES
            If umservico.ForcaMedidas = True Then
                If umpacote.Comprimento <= 0 OrElse umpacote.Largura <= 0 Then Return 1
                If umpacote.Altura <= 0 Then Return 1
            End If
            If umpacote.Peso <= 0 Then Return 1
            'SOMAR PESOS
            DPeso += umpacote.Peso
            DPeso = Math.Round(DPeso, 2)
            DVolumetria = (umpacote.Altura * umpacote.Largura * umpacote.Comprimento) + DVolumetria
            DVolumetria = Math.Round(DVolumetria, 2)
        Next

        If DPeso > umservico.Peso_Max_CP Then Return 1
        If DVolumetria > umservico.Volumetria_Max_CP Then Return 1

        Return 0
    End Function
    Public Shared Sub Inserir(ByVal umaCarta_Porte As clsCartas_Porte, Optional Etiqueta As Classes.TipoEtiqueta = TipoEtiqueta.A6)
        ' Serie is cleared before InserirManual runs. A Nothing waybill is passed on unchanged.
        If umaCarta_Porte IsNot Nothing Then umaCarta_Porte.Serie = Nothing
        InserirManual(umaCarta_Porte, Etiqueta)
    End Sub

    ''' <summary>
    ''' Converte o Serviço da Carta de Porte no Serviço Interno quando o Código Postal de Destino é interno
    ''' </summary>
    Private Shared Sub ConverterServico(umaCarta_Porte As clsCartas_Porte)
        Dim listaInternos As List(Of CodigoPostalInterno) = bllCodigos_Postais.ListaInternosSemRotaESCach()
        Dim cliente As clsUtilizadores = bllUtilizadores.FichaCompleta(umaCarta_Porte.Utilizador)
        ' Entidade must have a value, or .Value throws InvalidOperationException.
        Dim id As Guid = cliente.Entidade.Value
        Dim entidade As Entidade = Entidades.Ficha(id)
        Dim entidadeId As String = entidade.Codigo
        Dim exceptionIDCoimbra As Boolean = False

        ' Conversion is considered only when both countries are PT, compared case-insensitively.
        If listaInternos IsNot Nothing AndAlso umaCarta_Porte.PaisDestinatario.ToUpper = "PT" AndAlso umaCarta_Porte.PaisRemetente.ToUpper = "PT" Then
            'Obter se Code Postal é Interno 
            Dim CodigoPostalInterno As Classes.CodigoPostalInterno = listaInternos.Where(Function(cp) $"{cp.Prefixo}-{cp.Sufixo}" = umaCarta_Porte.CodigoPostalDestinatario).FirstOrDefault
            Dim CodigoPostalInternoRemetente As Classes.CodigoPostalInterno = listaInternos.Where(Function(cp) $"{cp.Prefixo}-{cp.Sufixo}" = umaCarta_Porte.CodigoPostalRemetente).FirstOrDefault
            If CodigoPostalInterno IsNot Nothing Then

                ' A "vdc" destination, case-insensitive, is not converted unless the sender
                ' postcode is internal and its branch is exactly "sede". That comparison is
                ' case-sensitive.
                If CodigoPostalInterno.Filial.ToLower = "vdc" AndAlso (CodigoPostalInternoRemetente Is Nothing OrElse CodigoPostalInternoRemetente.Filial <> "sede") Then
                    exceptionIDCoimbra = True
                End If

                If Not exceptionIDCoimbra Then
                    ' Conversion also needs that no internal entry has a Prefixo equal to the
                    ' first four characters of the destination postcode. CORREIOINT, CARRO
                    ' DEDICADO and GRUPAGEM are never converted here. Substring(0, 4) is reached
                    ' only after an exact match, and it throws for a postcode shorter than four
                    ' characters.
                    If CodigoPostalInterno IsNot Nothing AndAlso listaInternos.Where(Function(ZR) ZR.Prefixo = umaCarta_Porte.CodigoPostalDestinatario.Substring(0, 4)).Count = 0 AndAlso (Not umaCarta_Porte.Servico.ToUpper = "CORREIOINT" AndAlso Not umaCarta_Porte.Servico.ToUpper = "CARRO DEDICADO" AndAlso Not umaCarta_Porte.Servico.ToUpper = "GRUPAGEM") Then
                        Dim s As Classes.clsServicos = bllServicos.Ficha(umaCarta_Porte.Servico)
                        If s Is Nothing Then
                            Throw New Exception("O serviço selecionado é inválido: " & umaCarta_Porte.Servico)
                        End If
                        ' This must run before Servico is overwritten. The original service is
                        ' kept for billing only when it differs from its internal service.
                        umaCarta_Porte.ServicoFaturacao = If(s.Servico <> s.ServicoInterno, umaCarta_Porte.Servico, umaCarta_Porte.ServicoFaturacao)
                        umaCarta_Porte.Servico = s.ServicoInterno
                        umaCarta_Porte.FilialDestino = CodigoPostalInterno.Filial

                        ' Converteu is set only on this path. ConverterServicoRotaES does not set
                        ' it.
                        umaCarta_Porte.Converteu = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converte o Serviço da Carta de Porte no Serviço Interno quando o Código Postal de Destino pertence às Rotas ES
    ''' </summary>
    Private Shared Sub ConverterServicoRotaES(umaCarta_Porte As clsCartas_Porte)
        Dim listaInternos As List(Of CodigoPostalInterno) = bllCodigos_Postais.ListaInternosCachRotaES()
        ' The sender must be PT and the destination PT or ES. GRUPAGEM is not excluded here,
        ' unlike in ConverterServico.
        If listaInternos IsNot Nothing AndAlso umaCarta_Porte.PaisRemetente.ToUpper = "PT" AndAlso (umaCarta_Porte.PaisDestinatario.ToUpper = "PT" _
                 Or umaCarta_Porte.PaisDestinatario.ToUpper = "ES") AndAlso (umaCarta_Porte.Servico.ToUpper <> "CORREIOINT" _
                 AndAlso umaCarta_Porte.Servico.ToUpper <> "CARRO DEDICADO") Then
            'Obter se Code Postal é Interno 
            Dim CodigoPostalInterno As Classes.CodigoPostalInterno = listaInternos.Where(Function(cp) $"{cp.Prefixo}-{cp.Sufixo}" = umaCarta_Porte.CodigoPostalDestinatario).FirstOrDefault
            If CodigoPostalInterno IsNot Nothing AndAlso listaInternos.Where(Function(ZR) ZR.Prefixo = umaCarta_Porte.CodigoPostalDestinatario.Substring(0, 4)).Count = 0 Then

                Dim s As Classes.clsServicos = bllServicos.Ficha(umaCarta_Porte.Servico)
                If s Is Nothing Then
                    Throw New Exception("O serviço selecionado é inválido: " & umaCarta_Porte.Servico)
                End If
                umaCarta_Porte.ServicoFaturacao = If(s.Servico <> s.ServicoInterno, umaCarta_Porte.Servico, umaCarta_Porte.ServicoFaturacao)
                umaCarta_Porte.Servico = s.ServicoInterno
                umaCarta_Porte.FilialDestino = CodigoPostalInterno.Filial

            End If
        End If

    End Sub

    ''' <summary>
    ''' Permite saber se a Recolha é na Morada do Cliente
    ''' </summary>
    Private Shared Function MoradaRecolha(umaCarta_Porte As clsCartas_Porte, Cliente As Classes.clsUtilizadores) As Boolean
        ' Both postcode and city must match the customer's record by exact, case-sensitive string
        ' equality.
        If umaCarta_Porte.CodigoPostalRemetente = Cliente.Codigo_Postal AndAlso umaCarta_Porte.CidadeRemetente = Cliente.Localidade Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Permite validar se o Codigo Postal é interno e não é Rotas ES
    ''' </summary>
    Private Shared Function CodigoPostalRecolha(umaCarta_Porte As clsCartas_Porte) As Boolean
        Dim listaInternos As List(Of CodigoPostalInterno) = bllCodigos_Postais.ListaInternosSemRotaESCach()
        If listaInternos IsNot Nothing Then
            'Obter se Code Postal é Interno 
            Dim CodigoPostalInterno As Classes.CodigoPostalInterno = listaInternos.Where(Function(cp) $"{cp.Prefixo}-{cp.Sufixo}" = umaCarta_Porte.CodigoPostalDestinatario).FirstOrDefault
            ' This uses the same internal-postcode rule as ConverterServico, but without the
            ' country or service conditions.
            If CodigoPostalInterno IsNot Nothing AndAlso listaInternos.Where(Function(ZR) ZR.Prefixo = umaCarta_Porte.CodigoPostalDestinatario.Substring(0, 4)).Count = 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' This sets FilialDestino only when the destination postcode passes the internal rule. The
    ''' return value is always Nothing.
    ''' </summary>
    Public Shared Function ValidarFilialDestino(umaCarta_Porte As clsCartas_Porte) As Object
        Dim listaInternos As List(Of CodigoPostalInterno) = bllCodigos_Postais.ListaInternosSemRotaESCach()
        Dim CodigoPostalInterno As Classes.CodigoPostalInterno = listaInternos.Where(Function(cp) $"{cp.Prefixo}-{cp.Sufixo}" = umaCarta_Porte.CodigoPostalDestinatario).FirstOrDefault

        If CodigoPostalInterno IsNot Nothing AndAlso listaInternos.Where(Function(ZR) ZR.Prefixo = umaCarta_Porte.CodigoPostalDestinatario.Substring(0, 4)).Count = 0 Then
            umaCarta_Porte.FilialDestino = CodigoPostalInterno.Filial
        Else
            umaCarta_Porte.FilialDestino = umaCarta_Porte.FilialDestino
        End If
    End Function

    Public Shared Function ValidarVolumetriaPersonalizada(umaCarta_Porte As clsCartas_Porte) As Object

        Dim fatorVolumetrico As Decimal = 0
        Dim totalVolumetrico As Decimal = 0
        'Obter Peso com Volumetria
        Dim servico As String
        ' The billing service takes precedence, so a converted waybill uses the volumetric factor
        ' of the service it was sold as.
        If String.IsNullOrEmpty(umaCarta_Porte.ServicoFaturacao) Then
            servico = umaCarta_Porte.Servico
        Else
            servico = umaCarta_Porte.ServicoFaturacao
        End If

        Dim volumetriasCliente = bllServicos.VolumetriaServicos(umaCarta_Porte.Cliente, servico)

        If volumetriasCliente.Count > 0 AndAlso volumetriasCliente IsNot Nothing Then

            ' Only the first factor returned for this customer and service is used.
            fatorVolumetrico = volumetriasCliente.FirstOrDefault().Valor

            'Atualiza o peso volumetrico
            dalCartas_Porte.GetInstance().UpdateValorPesoVPacotes(umaCarta_Porte.Serie, CStr(umaCarta_Porte.Carta_Porte), fatorVolumetrico)

            Dim pacotesPV = bllCP_Pacotes.Lista(umaCarta_Porte.Carta_Porte, umaCarta_Porte.Serie)

            For Each cp As clsCP_Pacotes In pacotesPV
                ' Each package counts its larger weight. For example, Peso 2 and PesoV 3.5 add 3.5
                ' to the total.
                totalVolumetrico += Math.Max(cp.Peso, cp.PesoV)
            Next

            dalCartas_Porte.GetInstance().UpdateValorPesoAWB(umaCarta_Porte.Serie, CStr(umaCarta_Porte.Carta_Porte), totalVolumetrico, fatorVolumetrico)

        End If

    End Function

    ''' <summary>
    ''' Package and waybill limits come from the current service. Only the Saturday delivery check
    ''' uses the internal service. Returns 0 when all rules pass, or 1 otherwise.
    ''' </summary>
    Public Shared Function ValidarAWBConversaoInterna(umaCarta_Porte As clsCartas_Porte) As Integer

        'INICIALIZAR OS DADOS CP ORIGINAL **********************************************************
        Dim umservico As Classes.clsServicos = bllServicos.Ficha(umaCarta_Porte.Servico)
        ' Ficha is called again here. A Nothing result makes the ServicoInterno access throw.
        Dim codigoServicoInterno As String = bllServicos.Ficha(umaCarta_Porte.Servico).ServicoInterno
        Dim umservicoInterno As Classes.clsServicos = bllServicos.Ficha(codigoServicoInterno)


        ' REGRA DE NEGÓCIO 5: O seu peso tem de ser menor que o peso máximo do Serviço *************
        For i As Integer = 0 To umaCarta_Porte.Pacotes.Count - 1
            If umaCarta_Porte.Pacotes(i).Peso > umservico.Peso_Max Then
                Return 1
            End If

            If umaCarta_Porte.Pacotes(i).Largura > umservico.Largura_MAX Then
                Return 1
            End If

            If umaCarta_Porte.Pacotes(i).Altura > umservico.Altura_MAX Then
                Return 1
            End If

            If umaCarta_Porte.Pacotes(i).Comprimento > umservico.Comprimento_MAX Then
                Return 1
            End If

            ' The package volume is length × width × height. For example, 40 × 30 × 20 = 24000 is
            ' compared with Volumetria_MAX.
            Dim DimensoesNaoAutorizadaPeloWM As Boolean =
                    umaCarta_Porte.Pacotes(i).Comprimento * umaCarta_Porte.Pacotes(i).Largura * umaCarta_Porte.Pacotes(i).Altura > umservico.Volumetria_MAX
            If DimensoesNaoAutorizadaPeloWM Then
                Return 1
            End If

            ' The plain sum of the three sides is compared with Perimetro, not PerimetroMAX.
            If umaCarta_Porte.Pacotes(i).Comprimento + umaCarta_Porte.Pacotes(i).Largura + umaCarta_Porte.Pacotes(i).Altura > umservico.Perimetro Then
                Return 1
            End If

        Next
        ' The stored Total_Kgs is used, not a sum of package weights.
        If umaCarta_Porte.Total_Kgs > umservico.Peso_Max_CP Then
            Return 1
        End If

        ' Saturday delivery is accepted only if the internal service also offers it.
        If umaCarta_Porte.EntregaSabado = True And Not umservicoInterno.Entrega_Sabado = True Then
            Return 1
        End If

        Dim DVolumetria As Decimal = 0
        For i As Integer = 0 To umaCarta_Porte.Pacotes.Count - 1
            Dim umpacote As Classes.clsCP_Pacotes
            umpacote = umaCarta_Porte.Pacotes(i)
            DVolumetria = (umpacote.Altura * umpacote.Largura * umpacote.Comprimento) + DVolumetria
        Next

        ' The total volume across all packages is rounded once, after the loop. For example, 24000
        ' + 1500.456 gives 25500.46.
        DVolumetria = Math.Round(DVolumetria, 2)

        If DVolumetria > umservico.Volumetria_Max_CP Then Return 1

        Return 0

    End Function


End Class
