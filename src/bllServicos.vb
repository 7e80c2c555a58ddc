' Serves service operations to the layers above by forwarding each call to the object returned by
' DAL.dalServicos.GetInstance, covering service records, client service lists, volumetric and
' fuel-surcharge lookups, zones, package weights, additional costs and price tables. Most methods
' pass their arguments and the data layer's result through unchanged. GravarServicoPacotePesos and
' GravarServicoZona validate and filter their input first, and ImprimirTabela combines a
' data-layer query with Gerar. Some methods go through the shared adp_aux field and others call
' GetInstance inline, but both reach the same data-layer method.
Imports DAL
Imports System.Data.SqlClient
Imports TransReports

Public Class bllServicos
    Inherits bllBase

    ''' <summary>
    ''' Reassigned at the start of every method that uses it, so it only holds the latest
    ''' GetInstance result; no method here reads it before assigning it.
    ''' </summary>
    Private Shared adp_aux As DAL.dalServicos

    Public Overloads Shared Sub Inserir(ByVal umServico As Classes.clsServicos)
        adp_aux = DAL.dalServicos.GetInstance()
        adp_aux.Inserir(umServico)
    End Sub

    Public Overloads Shared Sub Eliminar(ByVal Servico As String)
        adp_aux = DAL.dalServicos.GetInstance()
        adp_aux.Eliminar(Servico)
    End Sub

    Public Overloads Shared Sub Alterar(ByVal umServico As Classes.clsServicos)
        adp_aux = DAL.dalServicos.GetInstance()
        adp_aux.Alterar(umServico)
    End Sub

    Public Overloads Shared Function Lista() As List(Of Classes.clsServicos)
        adp_aux = DAL.dalServicos.GetInstance()
        Return adp_aux.Lista()
    End Function
    ''' <summary>
    ''' Returns plain strings rather than service objects; the service and client codes reach the
    ''' data layer as given.
    ''' </summary>
    Public Overloads Shared Function ListaEmpresasPrecos(Servico As String, Cliente As String) As List(Of String)
        adp_aux = DAL.dalServicos.GetInstance()
        Return adp_aux.ListaEmpresasPrecos(Servico, Cliente)
    End Function
    ''' <summary>
    ''' Overload chosen when a company code is passed; the code is forwarded unchanged and the data
    ''' layer decides what it selects.
    ''' </summary>
    Public Overloads Shared Function Lista(ByVal Empresa As String) As List(Of Classes.clsServicos)
        adp_aux = DAL.dalServicos.GetInstance()
        Return adp_aux.Lista(Empresa)
    End Function

    Public Overloads Shared Function Lista_2() As List(Of Classes.clsServicos)
        adp_aux = DAL.dalServicos.GetInstance()
        Return adp_aux.Lista_2()
    End Function

    ''' <summary>
    ''' Unlike the methods above, this method and most of those below call GetInstance inline and
    ''' leave adp_aux untouched.
    ''' </summary>
    Public Overloads Shared Function ListaAtivos() As List(Of Classes.clsServicos)
        Return DAL.dalServicos.GetInstance().ListaAtivos()
    End Function

    Public Overloads Shared Function ListaServicosAtivosCliente(Cliente As String) As List(Of Classes.clsServicos)
        Return DAL.dalServicos.GetInstance().ListaServicosAtivosCliente(Cliente)
    End Function
    Public Overloads Shared Function ListaAtivosETiposDeVolumes() As List(Of Classes.clsServicos)
        Return DAL.dalServicos.GetInstance().ListaAtivosETiposDeVolumes()
    End Function
    Public Overloads Shared Function ListaAtivosETiposDeVolumesCliente(Cliente As String) As List(Of Classes.clsServicos)
        Return DAL.dalServicos.GetInstance().ListaAtivosETiposDeVolumesCliente(Cliente)
    End Function
    Public Overloads Shared Function VolumetriaServicos(ByVal codigo As String, ByVal servico As String) As List(Of Classes.clsVolumetriaServico)
        Return DAL.dalServicos.GetInstance().getVolumetriaServico(codigo, servico)
    End Function
    ''' <summary>
    ''' Declared with no return type, so it returns Object and callers must cast the data layer's
    ''' result; the same holds for the next five functions.
    ''' </summary>
    Public Overloads Shared Function VolumetriaServicoCliente(ByVal num_carta_porte_ext As String, ByVal cartaporte As String)
        Return DAL.dalServicos.GetInstance().getVolumetriaServicoCliente(num_carta_porte_ext, cartaporte)
    End Function
    Public Overloads Shared Function VolumetriaPersonalizadaCliente(ByVal codigo As String, ByVal servico As String)
        Return DAL.dalServicos.GetInstance().getVolumetriaPersonalizadaCliente(codigo, servico)
    End Function
    Public Overloads Shared Function VolumetriaPersonalizadaClienteCP(ByVal num_carta_porte_ext As String, ByVal cartaporte As String)
        Return DAL.dalServicos.GetInstance().getVolumetriaPersonalizadaClienteCP(num_carta_porte_ext, cartaporte)
    End Function
    Public Overloads Shared Function VolumetriaContasUPS(ByVal Servico As String, ByVal Conta As String)
        Return DAL.dalServicos.GetInstance().VolumetriaContasUPS(Servico, Conta)
    End Function
    Public Overloads Shared Function CodigoPostalIC(ByVal CodigoPostal As String, ByVal Pais As String)
        Return DAL.dalServicos.GetInstance().CodigoPostalIC(CodigoPostal, Pais)
    End Function
    ''' <summary>
    ''' The eleven arguments are forwarded positionally in the same order to getUPSContaConversao,
    ''' so the three Decimal weights must stay in the order PesoMenor, PesoMaior, PesoReal on both
    ''' sides.
    ''' </summary>
    Public Overloads Shared Function UPSContaConversao(PaisOrigem As String, PaisDestino As String, Servico As String, CodigoPostalOrigem As String, CodigoPostalDestino As String, TipoPacote As String, Empresa As String, PesoMenor As Decimal, PesoMaior As Decimal, PesoReal As Decimal, Conta As String)
        Return DAL.dalServicos.GetInstance().getUPSContaConversao(PaisOrigem, PaisDestino, Servico, CodigoPostalOrigem, CodigoPostalDestino, TipoPacote, Empresa, PesoMenor, PesoMaior, PesoReal, Conta)
    End Function
    ''' <summary>
    ''' Takes valor, carta_porte and peso in that order, unlike UpdateValorPesoCPPacotes below,
    ''' which takes serie first; both forward positionally.
    ''' </summary>
    Public Overloads Shared Sub UpdateValorVolumetria(ByVal valor As Decimal, ByVal carta_porte As String, ByVal peso As Decimal)
        DAL.dalServicos.GetInstance().UpdateValorVolumetria(valor, carta_porte, peso)
    End Sub
    Public Overloads Shared Sub UpdateValorPesoCPPacotes(ByVal serie As String, ByVal carta_porte As String, ByVal peso As Decimal)
        DAL.dalServicos.GetInstance().UpdateValorPesoCPPacotes(serie, carta_porte, peso)
    End Sub
    Public Overloads Shared Function TaxaCombustivelServicosCliente(ByVal codigo As String, ByVal servico As String) As List(Of Classes.clsTaxaCombustivelServico)
        Return DAL.dalServicos.GetInstance().getTaxaCombustivelServicoCliente(codigo, servico)
    End Function
    Public Overloads Shared Function TaxaCombustivelServicosGeral(ByVal servico As String) As List(Of Classes.clsTaxaCombustivelServico)
        Return DAL.dalServicos.GetInstance().getTaxaCombustivelServico(servico)
    End Function

    ''' <summary>
    ''' Returns an untyped DataTable instead of clsServicos objects, so its column names come from
    ''' the data-layer query.
    ''' </summary>
    Public Overloads Shared Function Servico_Pais(Pais As String, Cliente As String) As DataTable
        adp_aux = DAL.dalServicos.GetInstance()
        Return adp_aux.Servico_Pais(Pais, Cliente)
    End Function

    Public Overloads Shared Function Ficha(ByVal Servico As String) As Classes.clsServicos
        adp_aux = DAL.dalServicos.GetInstance()
        Return adp_aux.Ficha(Servico)
    End Function
    ''' <summary>
    ''' Paged overload: page number and size are Short values (at most 32767), Ordem is a Boolean,
    ''' and the three Pesquisa_ arguments give a search field, its text and its condition; all of
    ''' them are forwarded unvalidated and the data layer builds the clsJQLista.
    ''' </summary>
    Public Overloads Shared Function Lista(ByVal Pagina As Short, ByVal Tamanho As Short, ByVal Campo_Ordenacao As String, ByVal Ordem As Boolean, ByVal Pesquisa_Campo As String, ByVal Pesquisa_Texto As String, ByVal Pesquisa_Condicao As String) As Classes.clsJQLista
        adp_aux = DAL.dalServicos.GetInstance()
        Return adp_aux.Lista(Pagina, Tamanho, Campo_Ordenacao, Ordem, Pesquisa_Campo, Pesquisa_Texto, Pesquisa_Condicao)

    End Function
    Public Shared Function getServicoClientesZonas(ByVal servico As String) As List(Of Classes.clsZona_Clientes)
        Return DAL.dalServicos.GetInstance().getServicoClientesZonas(servico)
    End Function
    ''' <summary>
    ''' Checks run in this order: package code, then the weight list, then at least one weight left
    ''' after filtering. The first failure throws a plain Exception and nothing is saved.
    ''' </summary>
    Public Shared Sub GravarServicoPacotePesos(ByVal umRegisto As Classes.ServicoPacotesPesos)
        If String.IsNullOrEmpty(umRegisto.Pacote) Then Throw New Exception("Tem de especificar o tipo de pacote!")
        If umRegisto.Pesos Is Nothing Then Throw New Exception("Tem de especificar os pesos!")
        ' Keeps only strictly positive weights and writes the filtered list back onto the caller's
        ' object, so the caller sees the change. For example, {0, 1.5, -2, 3} becomes {1.5, 3}.
        umRegisto.Pesos = umRegisto.Pesos.Where(Function(x) x > 0).ToList
        ' A list that held only zero or negative weights, such as {0, -1}, is empty after
        ' filtering and is rejected with the same message as a missing list.
        If umRegisto.Pesos.Count = 0 Then Throw New Exception("Tem de especificar os pesos!")
        DAL.dalServicos.GetInstance.GravarServicoPacotePesos(umRegisto)
    End Sub
    Public Shared Sub deleteServicoPacote(ByVal ServicoPacote As Long)
        DAL.dalServicos.GetInstance.deleteServicoPacote(ServicoPacote)
    End Sub
    ''' <summary>
    ''' Follows the same pattern as GravarServicoPacotePesos: zone and zone type must be non-empty,
    ''' and the country list must exist and still hold an entry after blank ones are removed.
    ''' </summary>
    Public Shared Sub GravarServicoZona(ByVal umRegisto As Classes.ServicoZona)
        If String.IsNullOrEmpty(umRegisto.Zona) Then Throw New Exception("Tem de especificar a zona!")
        If String.IsNullOrEmpty(umRegisto.Tipo) Then Throw New Exception("Tem de especificar o tipo de zona!")
        If umRegisto.Paises Is Nothing Then Throw New Exception("Tem de especificar os paises!")
        ' Removes entries whose Pais is null or empty and replaces the caller's list; for Pais
        ' values "PT", "" and Nothing, only the "PT" entry remains. An entry that is itself
        ' Nothing would throw when x.Pais is read.
        umRegisto.Paises = umRegisto.Paises.Where(Function(x) Not String.IsNullOrEmpty(x.Pais)).ToList
        If umRegisto.Paises.Count = 0 Then Throw New Exception("Tem de especificar os paises!")
        DAL.dalServicos.GetInstance.GravarServicoZona(umRegisto)
    End Sub
    Public Shared Sub deleteServicoZona(ByVal ServicoZona As Long)
        DAL.dalServicos.GetInstance.deleteServicoZona(ServicoZona)
    End Sub
    Public Overloads Shared Function getModosFaturacao() As List(Of Classes.ModoFaturacao)
        Return DAL.dalServicos.GetInstance().getModosFaturacao()
    End Function
    Public Overloads Shared Function getCustosAdicionais() As List(Of Classes.ServicoCustoAdicional)
        Return DAL.dalServicos.GetInstance().getCustosAdicionais()
    End Function
    Public Shared Function getServicosCliente(ByVal Cliente As String) As List(Of Classes.clsClienteServico)
        Return DAL.dalServicos.GetInstance.getServicosCliente(Cliente)
    End Function
    Public Overloads Shared Function ServicosPaisCodigoPostal(ByVal PaisOrigem As String, ByVal PaisDestino As String, ByVal Cliente As String, ByVal CodigoPostalOrigem As String, ByVal CodigoPostalDestino As String, ByVal ServicoAtual As String) As List(Of Classes.clsServicos)
        Return DAL.dalServicos.GetInstance().ServicosPaisCodigoPostal(PaisOrigem, PaisDestino, Cliente, CodigoPostalOrigem, CodigoPostalDestino, ServicoAtual)
    End Function
    Public Overloads Shared Function getServicoPesosECustosAdicionais(ByVal Servico As String, ByVal Cliente As String) As Classes.ClienteServicoPrecos
        Return DAL.dalServicos.GetInstance().getServicoPesosECustosAdicionais(Servico, Cliente)
    End Function
    ''' <summary>
    ''' Operador is passed to the data layer together with the prices, as it is for the entity
    ''' version below, AlterarCustoAdicionalValorTodosClientes and CopiarTabelas.
    ''' </summary>
    Public Shared Sub gravarServicoClientePesosECustosAdicionaisPrecos(ByVal umRegisto As Classes.ClienteServicoPrecos, ByVal Operador As String)
        DAL.dalServicos.GetInstance().gravarServicoClientePesosECustosAdicionaisPrecos(umRegisto, Operador)
    End Sub
    Public Shared Sub gravarServicoEntidadePesosECustosAdicionaisPrecos(ByVal umRegisto As Classes.EntidadeServicoPrecos, ByVal Operador As String)
        DAL.dalServicos.GetInstance().gravarServicoEntidadePesosECustosAdicionaisPrecos(umRegisto, Operador)
    End Sub
    ''' <summary>
    ''' Works in two steps: the data layer returns a DataTable for the client and the chosen
    ''' services, then Gerar.ImprimirTabela builds the returned EtiquetaPDFReturn from it. Tipo is
    ''' used by both steps, while Agrupar reaches only the second.
    ''' </summary>
    Public Shared Function ImprimirTabela(ByVal Cliente As String, ByVal Servicos As List(Of String), ByVal Tipo As String, ByVal Agrupar As Boolean) As Classes.EtiquetaPDFReturn
        Dim dta As DataTable = DAL.dalServicos.GetInstance().getEmpresaClienteTabelaPrecos(Cliente, Servicos, Tipo)
        Return Gerar.ImprimirTabela(dta, Tipo, Agrupar)
    End Function
    Public Shared Function getServicosTaxas() As List(Of Classes.clsSimples)
        Return DAL.dalServicos.GetInstance.getServicosTaxas()
    End Function
    ''' <summary>
    ''' The weight, the three dimensions and the volume count are forwarded as given; this layer
    ''' does not check for zero or negative values.
    ''' </summary>
    Public Shared Function ver_Precos(Cliente As String, Pais As String, Tipo_Pacote As String, Peso As Decimal, comprimento As Decimal, largura As Decimal, altura As Decimal, Volumes As Integer) As DataTable
        Return DAL.dalServicos.GetInstance().ver_Precos(Cliente, Pais, Tipo_Pacote, Peso, comprimento, largura, altura, Volumes)
    End Function
    Public Shared Sub GravarServicoTipoVolumeExtra(ByVal umRegisto As Classes.ServicoTipoVolumeExtra)
        DAL.dalServicos.GetInstance.GravarServicoTipoVolumeExtra(umRegisto)
    End Sub
    Public Shared Sub EliminarServicoTipoVolumeExtra(ByVal umRegisto As Classes.ServicoTipoVolumeExtra)
        DAL.dalServicos.GetInstance.EliminarServicoTipoVolumeExtra(umRegisto)
    End Sub
    ''' <summary>
    ''' ValorKg comes last, after Operador, in both this signature and the data-layer call.
    ''' </summary>
    Public Shared Sub AlterarCustoAdicionalValorTodosClientes(Servico As String, CustoAdicional As String, Valor As Decimal, Operador As String, ByVal ValorKg As Decimal)
        DAL.dalServicos.GetInstance.AlterarCustoAdicionalValorTodosClientes(Servico, CustoAdicional, Valor, Operador, ValorKg)
    End Sub
    Public Shared Function Pesquisa_Nome(Servico As String) As Classes.clsSimples
        Return DAL.dalServicos.GetInstance.Pesquisa_Nome(Servico)
    End Function
    ''' <summary>
    ''' Every option is forwarded positionally in the same order, so adding or reordering a flag
    ''' here must be mirrored in the data layer; the two Decimal percentages are not range-checked
    ''' in this layer.
    ''' </summary>
    Public Shared Sub CopiarTabelas(ClienteOrigem As String, ClienteDestino As String, Servicos As List(Of String), EliminarTabelas As Boolean, PercentagemImportacao As Decimal, PercentagemExportacao As Decimal, TiposVolumesExtras As Boolean, CustosAdicionais As Boolean, Pesos As Boolean, PesosAdicionais As Boolean, Desconto As Boolean, Operador As String)
        DAL.dalServicos.GetInstance.CopiarTabelas(ClienteOrigem, ClienteDestino, Servicos, EliminarTabelas, PercentagemImportacao, PercentagemExportacao, TiposVolumesExtras, CustosAdicionais, Pesos, PesosAdicionais, Desconto, Operador)
    End Sub
    Public Shared Function getServicosEtiqueta() As List(Of Classes.clsEtiquetaDevolucao)
        Return DAL.dalServicos.GetInstance.getServicosEtiqueta()
    End Function
End Class
