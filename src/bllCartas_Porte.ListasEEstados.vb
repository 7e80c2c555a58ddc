' Business-layer entry points for transport notes, mostly forwarding to the DAL.dalCartas_Porte
' singleton either directly or through the shared adp_aux field, which every method here reassigns
' just before using it, so none depends on an earlier call having set it. A few methods add work
' of their own. InserirTransnautica numbers a note, books it through the Alnetro shipment
' integration, stores the carrier reference and creates empty label rows. Duplicar prepares an
' existing note to be saved again as a new one. Anular voids a shipment at the matching external
' carrier and emails the given address when that fails. Detail loaders attach packages and state
' history after the DAL read, and the label and report methods pass DAL tables to
' TransReports.Gerar to build PDFs.
Imports System.ComponentModel

Partial Public Class bllCartas_Porte
    Inherits bllBase

#Region "Insert/Update/Delete"

    ''' <summary>
    ''' Books a note with the Alnetro integration and then records the result locally, in this
    ''' order: number, carrier call, external reference, then one empty label per returned package
    ''' row.
    ''' </summary>
    Private Shared Sub InserirTransnautica(umaCarta_Porte As Classes.clsCartas_Porte, Operacao As Action, Etiqueta As Classes.TipoEtiqueta)
        ' Numbering must come first, because the carrier call and the later update both use
        ' Serie and Carta_Porte from the note.
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then getNextNumber(umaCarta_Porte)
        ' Operacao is wrapped in a lambda and handed to the integration, which decides when to run
        ' it; the Etiqueta argument only reaches this call. A Nothing result ends the method
        ' before the external fields and labels are written.
        Using ds = Integration.Fornecedores.Alnetro.Shipment.Inserir(umaCarta_Porte, Sub() Operacao(), Etiqueta)
            If ds Is Nothing Then Return
            ' Persists Empresa_Externa, Num_Carta_Porte_Ext and Servico_Ext as they stand on the
            ' note after the carrier call, keyed by the Serie and Carta_Porte set during
            ' numbering.
            BLL.bllCartas_Porte.Alterar_Carta_Porte_Empresa_Ext(umaCarta_Porte.Serie, umaCarta_Porte.Carta_Porte, umaCarta_Porte.Empresa_Externa, umaCarta_Porte.Num_Carta_Porte_Ext, umaCarta_Porte.Servico_Ext)
            Dim Etiquetas As New List(Of Classes.clsEtiqueta)
            ' Each returned row becomes one label. Pacote comes from the ID column and
            ' Carta_Porte_Ext from the CartaPorte column, and the label text starts empty with
            ' type Vazia. New Guid(umaCarta_Porte.ID) throws when ID is not a GUID string. An
            ' empty result still reaches Inserir_Etiquetas, with an empty list.
            For Each dr As DataRow In ds.Rows
                Etiquetas.Add(New Classes.clsEtiqueta With {
                              .Carta_Porte = New Guid(umaCarta_Porte.ID),
                              .Pacote = dr("ID"),
                              .Etiqueta = "",
                              .Carta_Porte_Ext = dr("CartaPorte"),
                              .Tipo = Classes.TipoEtiqueta.Vazia
                              })
            Next
            BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
            ' Runs inside the Using block, so ds is disposed only after the labels are saved. An
            ' exception here leaves the external fields written just above in place.
            adp_aux.Inserir_Etiquetas(Etiquetas)
        End Using
    End Sub

    Private Shared Sub Validar(ByRef umaCarta_Porte As Classes.clsCartas_Porte)
        DAL.dalCartas_Porte.GetInstance.Validar(umaCarta_Porte)
    End Sub

    ''' <summary>
    ''' InserirTransnautica calls this only when Serie is empty, then reads Serie and Carta_Porte
    ''' back from the same object for the carrier call and the update.
    ''' </summary>
    Private Shared Sub getNextNumber(ByRef umaCarta_Porte As Classes.clsCartas_Porte)
        DAL.dalCartas_Porte.GetInstance.getNextNumber(umaCarta_Porte)
    End Sub

    Private Shared Sub getFilial(ByRef umaCarta_Porte As Classes.clsCartas_Porte)
        DAL.dalCartas_Porte.GetInstance.getFilial(umaCarta_Porte)
    End Sub

    Private Shared Sub InserirCP(ByRef umaCarta_Porte As Classes.clsCartas_Porte)
        DAL.dalCartas_Porte.GetInstance.Inserir(umaCarta_Porte)
    End Sub

    Private Shared Sub AlterarCP(ByRef umCarta_Porte As Classes.clsCartas_Porte, Operador As String)
        adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.Alterar(umCarta_Porte, Operador)
    End Sub

    Public Shared Sub Eliminar(Carta_Porte As Integer, Serie As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.Eliminar(Carta_Porte, Serie)
    End Sub

#End Region

    Public Shared Function Lista() As List(Of Classes.clsCartas_Porte)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Lista()
    End Function

    Public Shared Function ListaEntregasCOD(Estafeta As String, Data As Date) As List(Of Classes.clsEstafetasEntregasCOD)
        Return DAL.dalCartas_Porte.GetInstance().ListaEntregasCOD(Estafeta, Data)
    End Function

    Public Shared Function ListaEntregasCODTodos(Data As Date) As List(Of Classes.clsEstafetasEntregasCOD)
        Return DAL.dalCartas_Porte.GetInstance().ListaEntregasCODTodos(Data)
    End Function

    Public Shared Function ListaEntregasEstafeta(Estafeta As String, Data As Date) As List(Of Classes.clsEntregasEstafeta)
        Return DAL.dalCartas_Porte.GetInstance().ListaEntregasEstafeta(Estafeta, Data)
    End Function

    Public Shared Function ListaHistoricoSeguros(TipologiaCarga As String, DataInicio As Date, DataFim As Date) As List(Of Classes.clsHistoricoSeguro)
        Return DAL.dalCartas_Porte.GetInstance().ListaHistoricoSeguros(TipologiaCarga, DataInicio, DataFim)
    End Function

    ''' <summary>
    ''' Each note gets its packages through a separate bllCP_Pacotes.Lista call keyed by carta_porte
    ''' and Serie, so the number of calls grows with the list. An empty list comes back as it is.
    ''' </summary>
    Public Shared Function Lista_UPS() As List(Of Classes.clsCarta_Porte_UPS)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Dim Cartas_Porte As List(Of Classes.clsCarta_Porte_UPS) = adp_aux.Lista_UPS()
        For Each CP In Cartas_Porte
            CP.Pacotes = bllCP_Pacotes.Lista(CP.carta_porte, CP.Serie)
        Next
        Return Cartas_Porte
    End Function

    Public Shared Function PesquisaNumeroCartaPorteExt(Numero_Carta_Porte_Ext As String, Empresa As String) As Classes.clsCartas_Porte
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.PesquisaNumeroCartaPorteExt(Numero_Carta_Porte_Ext, Empresa)
    End Function

    Public Shared Function PesquisaCartaPorteID(CartaPorte As String) As Classes.clsCartas_Porte
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.PesquisaCartaPorteID(CartaPorte)
    End Function

    Public Shared Function FichaNumero(CartaPorte As String) As Classes.clsCartas_Porte
        Return DAL.dalCartas_Porte.GetInstance.FichaNumero(CartaPorte)
    End Function

    Public Shared Function Ficha(Carta_Porte As Integer, Serie As String) As Classes.clsCartas_Porte
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Ficha(Carta_Porte, Serie)
    End Function

    Public Shared Function Ficha(ID As String) As Classes.clsCartas_Porte
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Ficha(ID)
    End Function

    ''' <summary>
    ''' Mutates and returns the object it is given rather than a copy, so the caller's instance
    ''' becomes the duplicate and keeps every field not reset below.
    ''' </summary>
    Public Shared Function Duplicar(umaCartaPorte As Classes.clsCartas_Porte) As Classes.clsCartas_Porte
        Dim umCliente = bllUtilizadores.FichaCompleta(umaCartaPorte.Cliente)
        If umaCartaPorte Is Nothing Then umaCartaPorte = New Classes.clsCartas_Porte
        umaCartaPorte.Estado = "Aberta"
        ' Number, series and every external-carrier field are blanked so the copy saves as a
        ' new note. An empty Serie is also what makes InserirTransnautica fetch a fresh number.
        umaCartaPorte.Carta_Porte = Nothing
        umaCartaPorte.Serie = ""
        umaCartaPorte.Empresa_Externa = ""
        umaCartaPorte.Num_Carta_Porte_Ext = ""
        umaCartaPorte.Servico_Ext = ""
        umaCartaPorte.N_Recolha = ""

        umaCartaPorte.Estado_Seguro = ""
        umaCartaPorte.Validacao_Seguro_Operador = ""
        umaCartaPorte.Data_Validacao_Seguro = Nothing

        ' Estado_Seguro ends as "0" only when Seguro is "1" and as Nothing otherwise. The empty
        ' string set a few lines above never survives.
        If umaCartaPorte.Seguro = "1" Then
            umaCartaPorte.Estado_Seguro = "0"
        Else
            umaCartaPorte.Estado_Seguro = Nothing
        End If

        umaCartaPorte.Utilizador = Nothing         ' --> Se a carta porte for duplicada de outro cliente, este campo deve ser resetado. 
        ' A Conta_Terceiros note, or a Conta_Alnetro note whose ContaTerceiros is anything
        ' other than "Y6W565", keeps the payment and customs settings it already carries.
        ' Every other note takes all four fields from the client's current record, so the copy
        ' follows later changes to the client's payment setup.
        If umaCartaPorte.PagamentoPortes = Classes.PagamentoPortesTipo.Conta_Terceiros OrElse (umaCartaPorte.PagamentoPortes = Classes.PagamentoPortesTipo.Conta_Alnetro AndAlso umaCartaPorte.ContaTerceiros <> "Y6W565") Then
            umaCartaPorte.PagamentoPortes = umaCartaPorte.PagamentoPortes
            umaCartaPorte.ContaTerceiros = umaCartaPorte.ContaTerceiros
            umaCartaPorte.PagamentoDespesasAlfandegarias = umaCartaPorte.PagamentoDespesasAlfandegarias
            umaCartaPorte.PagamentoDespesasAlfandegariasConta = umaCartaPorte.PagamentoDespesasAlfandegariasConta
        Else
            ' Example: a Conta_Alnetro note whose ContaTerceiros equals the value tested above
            ' falls here. It takes the client's four current values, even if the note held
            ' different ones.
            umaCartaPorte.PagamentoPortes = umCliente.PagamentoPortes
            umaCartaPorte.ContaTerceiros = umCliente.ContaTerceiros
            umaCartaPorte.PagamentoDespesasAlfandegarias = umCliente.PagamentoDespesasAlfandegarias
            umaCartaPorte.PagamentoDespesasAlfandegariasConta = umCliente.PagamentoDespesasAlfandegariasConta
        End If

        Return umaCartaPorte
    End Function

    ''' <summary>
    ''' Packages and states are attached only when the DAL finds the note. A Nothing result is
    ''' returned unchanged, with no further calls.
    ''' </summary>
    Public Shared Function Ficha2(Carta_Porte As String) As Classes.clsCartas_Porte
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Dim CP = adp_aux.Ficha2(Carta_Porte)
        If CP IsNot Nothing Then
            CP.Pacotes = bllCP_Pacotes.Lista(CP.Carta_Porte, CP.Serie)
            CP.Estados = bllCP_Estados.Lista(CP.Carta_Porte, CP.Serie)
        End If
        Return CP
    End Function

    Public Shared Function Historico(DataInicio As DateTime, DataFim As DateTime) As DataTable
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Historico(DataInicio, DataFim)
    End Function

    Public Shared Function Lista_Faturacao(Carta_Porte As List(Of String)) As List(Of Classes.clsCartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance.Lista_Faturacao(Carta_Porte)
    End Function

    Public Shared Function Lista_Faturacao_Recolhas(Carta_Porte As List(Of String)) As List(Of Classes.clsCartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance.Lista_Faturacao_Recolhas(Carta_Porte)
    End Function

    ''' <summary>
    ''' Date-range overload of the list-of-numbers version above; the Recolhas pair mirrors both
    ''' forms.
    ''' </summary>
    Public Shared Function Lista_Faturacao(DataInicio As DateTime, DataFim As DateTime) As List(Of Classes.clsCartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance.Lista_Faturacao(DataInicio, DataFim)
    End Function

    Public Shared Function Lista_Faturacao_Recolhas(DataInicio As DateTime, DataFim As DateTime) As List(Of Classes.clsCartas_Porte)
        Return DAL.dalCartas_Porte.GetInstance.Lista_Faturacao_Recolhas(DataInicio, DataFim)
    End Function

    Public Shared Function Historico(Cliente As String, DataInicio As DateTime, DataFim As DateTime) As DataTable
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Historico(Cliente, DataInicio, DataFim)
    End Function

    ''' <summary>
    ''' Pagina and Numero_Registos are Int16, so page number and page size cannot exceed 32767. The
    ''' paging itself happens in the DAL query.
    ''' </summary>
    Public Shared Function Historico(Cliente As String, DataInicio As DateTime, DataFim As DateTime, Pagina As Int16, Numero_Registos As Int16) As DataTable
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Historico(Cliente, DataInicio, DataFim, Pagina, Numero_Registos)
    End Function

    Public Shared Function HistoricoCartaPorte(Cliente As String, CartaPorte As String) As DataTable
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.HistoricoCartaPorte(Cliente, CartaPorte)
    End Function

    Public Shared Function HistoricoDestinatario(Cliente As String, DataInicio As DateTime, DataFim As DateTime, Destinatario As String) As DataTable
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.HistoricoDestinatario(Cliente, DataInicio, DataFim, Destinatario)
    End Function

    Public Shared Function Abertas(Cliente As String) As DataTable
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Abertas(Cliente)
    End Function

    ''' <summary>
    ''' Action counterpart of Fecho_Dia below. It takes an Operador and returns nothing, while
    ''' Fecho_Dia only reads the day's table.
    ''' </summary>
    Public Shared Sub Fechar_Dia(Cliente As String, Operador As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.Fechar_Dia(Cliente, Operador)
    End Sub

    Public Shared Function Lista_Cartas_Porte_N_Ext(Empresa As String, Cartas_Porte As List(Of String)) As List(Of Classes.clsCarta_Porte_Cliente)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Lista_Cartas_Porte_N_Ext(Empresa, Cartas_Porte)
    End Function

    Public Shared Function Lista_Cartas_Porte_N_Ext_UPS(Cartas_Porte As List(Of String)) As List(Of Classes.clsCarta_Porte_Cliente)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Lista_Cartas_Porte_N_Ext_UPS(Cartas_Porte)
    End Function

    Public Shared Function Lista_Cartas_Porte_N_Ext_Tipsa(Empresa As String, Cartas_Porte As List(Of String)) As List(Of Classes.clsCarta_Porte_Cliente)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Lista_Cartas_Porte_N_Ext_Tipsa(Empresa, Cartas_Porte)
    End Function

    Public Shared Function Ver_Carta_Porte_N_Ext(Empresa As String, Cartas_Porte As String) As Classes.clsCarta_Porte_Cliente
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Ver_Carta_Porte_N_Ext(Empresa, Cartas_Porte)
    End Function

    ''' <summary>
    ''' Returns the same DAL table that FechoDiaReport turns into a PDF.
    ''' </summary>
    Public Shared Function Fecho_Dia(Cliente As String, Dia As DateTime) As DataTable
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Fecho_Dia(Cliente, Dia)
    End Function

    ''' <summary>
    ''' InserirTransnautica calls this after a successful carrier booking to store the external
    ''' company, number and service for the note.
    ''' </summary>
    Public Shared Sub Alterar_Carta_Porte_Empresa_Ext(Serie As String, Carta_Porte As Integer, Empresa_Externa As String, Num_Carta_Porte_Ext As String, Servico_Ext As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.Alterar_Carta_Porte_Empresa_Ext(Serie, Carta_Porte, Empresa_Externa, Num_Carta_Porte_Ext, Servico_Ext)
    End Sub

    Public Shared Sub Alterar_Estado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String, Operador As String, Data As DateTime)
        DAL.dalCartas_Porte.GetInstance.Alterar_Estado(Carta_Porte:=Carta_Porte, Serie:=Serie, Estado:=Estado, Observacoes:=Observacoes, Operador:=Operador, Data:=Data)
    End Sub

    ''' <summary>
    ''' Overload with an Operador; the one below omits it and calls the DAL overload without an
    ''' operator.
    ''' </summary>
    Public Shared Sub AlterarEstado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String, Operador As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.AlterarEstado(Carta_Porte, Serie, Estado, Observacoes, Operador)
    End Sub

    Public Shared Sub AlterarEstado(Carta_Porte As Integer, Serie As String, Estado As String, Observacoes As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.AlterarEstado(Carta_Porte, Serie, Estado, Observacoes)
    End Sub

    ''' <summary>
    ''' Validacao comes before Estado, and all of these are strings, so a swapped positional
    ''' call still compiles. The overload above takes a Data instead and is called with named
    ''' arguments.
    ''' </summary>
    Public Shared Sub Alterar_Estado(Carta_Porte As Integer, Serie As String, Validacao As String, Estado As String, Observacoes As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.Alterar_Estado(Carta_Porte, Serie, Validacao, Estado, Observacoes)
    End Sub

    Public Shared Sub Anular(Carta_Porte As Integer, Serie As String, Cliente As String, Operador As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.Anular(Carta_Porte, Serie, Cliente, Operador)
    End Sub

    Public Shared Sub AnularCPCliente(ByVal ID As Guid?, Numero As String, Cliente As String)
        DAL.dalCartas_Porte.GetInstance.AnularCPCliente(ID, Numero, Cliente)
    End Sub

    ''' <summary>
    ''' Voids the shipment only at the external carrier; this overload does not change the local
    ''' note, unlike the Integer and Serie overload above, which goes through the DAL.
    ''' </summary>
    Public Shared Sub Anular(CartaPorte As Classes.clsCartas_Porte, Operador As String, Email As String)
        Try
            ' ToLower makes the match case-insensitive. A company other than these four falls
            ' through with no carrier call and no error. A Nothing Empresa_Externa fails inside
            ' the Try and so also sends the error email.
            Select Case CartaPorte.Empresa_Externa.ToLower
                Case "ups"
                    ' The client record is read only to check that it exists. A missing client
                    ' throws before UPS is contacted, and that exception reaches the catch below
                    ' like any carrier error.
                    Dim UmCliente = BLL.bllUtilizadores.Ficha(CartaPorte.Cliente) ' --> vai buscar a ficha atualizada do cliente
                    If UmCliente Is Nothing Then Throw New Exception("O cliente não foi encontrado!")
                    Integration.Fornecedores.UPS.ServiceUPS.Eliminar(CartaPorte.Num_Carta_Porte_Ext)
                Case "envia"
                    ' Numbers that do not start with "0" skip the carrier call and end without
                    ' error.
                    If CartaPorte.Num_Carta_Porte_Ext.StartsWith("0") Then        '--> este IF protege a anulação manual de RENVIOS.
                        'NÃO REGISTA AEROOUTPUT ATUAL POIS O CRIAR AEROOUTPUT NA ENVIALIA NÃO ESTÁ PREPARADO
                        Integration.Fornecedores.Envialia.Client.Eliminar(CartaPorte.Num_Carta_Porte_Ext, CartaPorte.AgenciaEnvialia, CartaPorte.CodigoClienteEnvialia)
                    End If
                Case "tipsa"
                    If CartaPorte.Num_Carta_Porte_Ext.StartsWith("06") Then        '--> verifica se é Carta de Porte (06) ou Renvio (04). Renvio não é cria AEROOUTPUT
                        'NÃO REGISTA AEROOUTPUT ATUAL POIS O CRIAR AEROOUTPUT NA TIPSA NÃO ESTÁ PREPARADO
                        Integration.Fornecedores.Tipsa.Client.Eliminar(CartaPorte.Num_Carta_Porte_Ext, CartaPorte.AgenciaTipsa, CartaPorte.CodigoClienteTipsa)
                    End If
                Case "nauti"
                    ' Same client existence check as the UPS branch, done before voiding through
                    ' the Alnetro integration.
                    Dim UmCliente = BLL.bllUtilizadores.Ficha(CartaPorte.Cliente) ' --> vai buscar a ficha atualizada do cliente
                    If UmCliente Is Nothing Then Throw New Exception("O cliente não foi encontrado!")
                    Integration.Fornecedores.Alnetro.Shipment.Void(CartaPorte.Num_Carta_Porte_Ext)
            End Select
        Catch ex As Exception
            ' Every failure in the Select sends the email first and is then rethrown, so the
            ' caller still receives it after the notification.
            SendEmailErroAnulacao(CartaPorte.CartaPorte, CartaPorte.Empresa_Externa, ex.Message, Email, Operador)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Builds an HTML body, with the carrier error text after a line break, and sends it to the
    ''' single address given. Any exception while building or sending is swallowed, so Anular
    ''' rethrows the cancellation error rather than a mail failure.
    ''' </summary>
    Private Shared Sub SendEmailErroAnulacao(ByVal CartaPorte As String, ByVal Empresa As String, Erro As String, email As String, operador As String)
        Try
            Dim corpo As String = $"Não foi possível anular a carta de porte {CartaPorte} na {Empresa}.<br />" & Erro
            Dim umEmail = New Classes.Email
            umEmail.Assunto = "Erro ao anular carta de porte"
            umEmail.Texto = corpo
            umEmail.Operador = operador
            umEmail.ToList = New List(Of String)
            umEmail.ToList.Add(email)
            Emails.Enviar(umEmail)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function Numero_CP_Abertas(Cliente As String) As Integer
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Numero_CP_Abertas(Cliente)
    End Function

    ''' <summary>
    ''' Like Ficha2, but for a whole list. Each note costs two extra calls, one for packages and one
    ''' for states, both keyed by Carta_Porte and Serie.
    ''' </summary>
    Public Shared Function Lista_Em_Falta_Verificar(Data_Inicio As DateTime, Data_Fim As DateTime, Empresa As String) As List(Of Classes.clsCartas_Porte)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Dim Lista = adp_aux.Lista_Em_Falta_Verificar(Data_Inicio, Data_Fim, Empresa)
        For Each CP In Lista
            CP.Pacotes = bllCP_Pacotes.Lista(CP.Carta_Porte, CP.Serie)
            CP.Estados = bllCP_Estados.Lista(CP.Carta_Porte, CP.Serie)
        Next
        Return Lista
    End Function

    Public Shared Function Lista_Em_Falta_Verificar_2(Empresa As String, Filial As String, Dia As DateTime) As List(Of Classes.ClientesPorVerificar)
        Return DAL.dalCartas_Porte.GetInstance.Lista_Em_Falta_Verificar_2(Empresa, Filial, Dia)
    End Function

    Public Shared Function ver_Cartas_Porte_Erro_Faturacao() As List(Of Classes.clsCarta_Porte_Erro_Faturacao)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.ver_Cartas_Porte_Erro_Faturacao
    End Function

    Public Shared Sub Registar_Cartas_Porte_Erro_Faturacao_Verificado(umaCarta_Porte As Classes.clsCarta_Porte_Erro_Faturacao)
        adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.Registar_Cartas_Porte_Erro_Faturacao_Verificado(umaCarta_Porte)
    End Sub

    Public Shared Function Cartas_Porte_Faturar(Dia As DateTime) As List(Of String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Cartas_Porte_Faturar(Dia)
    End Function

    ''' <summary>
    ''' Returns a BindingList, which is what the System.ComponentModel import is for.
    ''' </summary>
    Public Shared Function Ver_Cartas_Porte_Exportar(Empresa As String, Servicos As List(Of String)) As BindingList(Of Classes.ClienteCartasPorte)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.Ver_Cartas_Porte_Exportar(Empresa, Servicos)
    End Function

    ''' <summary>
    ''' Formato and Posicao go straight to the PDF generator. The overloads below differ only in the
    ''' DAL query that selects the rows: by client, by ID, or by client and ID.
    ''' </summary>
    Public Shared Function Carta_Porte_Etiqueta(Carta_Porte As Integer, Serie As String, Formato As Classes.FormatoEtiqueta, Posicao As Int16) As List(Of Classes.EtiquetaPDFReturn)
        Dim ds As DataTable = DAL.dalCartas_Porte.GetInstance.Carta_Porte_Etiqueta(Carta_Porte, Serie)
        Return TransReports.Gerar.GerarEtiquetaPDF(ds, Formato, Posicao)
    End Function

    Public Shared Function Carta_Porte_Etiqueta(Cliente As String, Carta_Porte As Integer, Serie As String, Formato As Classes.FormatoEtiqueta, Posicao As Int16) As List(Of Classes.EtiquetaPDFReturn)
        Dim ds As DataTable = DAL.dalCartas_Porte.GetInstance.Carta_Porte_Etiqueta(Cliente, Carta_Porte, Serie)
        Return TransReports.Gerar.GerarEtiquetaPDF(ds, Formato, Posicao)
    End Function

    Public Shared Function Carta_Porte_Etiqueta_ID(ID As String, Formato As Classes.FormatoEtiqueta, Posicao As Int16) As List(Of Classes.EtiquetaPDFReturn)
        Dim ds As DataTable = DAL.dalCartas_Porte.GetInstance.Carta_Porte_Etiqueta_ID(ID)
        Return TransReports.Gerar.GerarEtiquetaPDF(ds, Formato, Posicao)
    End Function

    Public Shared Function Carta_Porte_Etiqueta_ID(Cliente As String, ID As String, Formato As Classes.FormatoEtiqueta, Posicao As Int16) As List(Of Classes.EtiquetaPDFReturn)
        Dim ds = DAL.dalCartas_Porte.GetInstance.Carta_Porte_Etiqueta_ID(Cliente, ID)
        Return TransReports.Gerar.GerarEtiquetaPDF(ds, Formato, Posicao)
    End Function

    Public Shared Function FechoDiaReport(Dia As DateTime, Cliente As Classes.clsUtilizadores) As Classes.EtiquetaPDFReturn
        ' When the centre lookup returns Nothing, the ?. operator passes a Nothing address to
        ' GerarFechoDia instead of throwing.
        Dim Centro = BLL.CTTExpresso.FichaCentroCach(Cliente.CTTExpressoCentro)
        Dim ds = DAL.dalCartas_Porte.GetInstance.Fecho_Dia(Cliente.Username, Dia)
        Return TransReports.Gerar.GerarFechoDia(ds, Dia, Cliente, Centro?.Morada)
    End Function

    Public Shared Sub AlterarObservacoes(CartaPorte As String, Observacoes As String, ErroFaturacao As Boolean, AcompanhamentoManual As Boolean, ServicoFaturacao As String, EnvioUrgente As Boolean, Operador As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.AlterarObservacoes(CartaPorte, Observacoes, ErroFaturacao, AcompanhamentoManual, ServicoFaturacao, EnvioUrgente, Operador)
    End Sub

    Public Shared Function Carta_Porte_Etiqueta_Resumo(ID As String) As Classes.EtiquetaPDFReturn
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Dim ds As DataTable = adp_aux.Carta_Porte_Etiqueta_Resumo(ID)
        ' Both summary-label methods pass Nothing for the generator's two trailing arguments. They
        ' differ only in whether the note is found by ID or by number and series.
        Return TransReports.Gerar.GerarEtiquetaPDFResumo(ds, Nothing, Nothing)
    End Function
    Public Shared Function Carta_Porte_Etiqueta_Resumo_2(Carta_Porte As Integer, Serie As String) As Classes.EtiquetaPDFReturn
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Dim ds As DataTable = adp_aux.Carta_Porte_Etiqueta_Resumo(Carta_Porte, Serie)
        Return TransReports.Gerar.GerarEtiquetaPDFResumo(ds, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Uses the same guide generator as the courier delivery reports below, fed by the guide query
    ''' for the given note numbers.
    ''' </summary>
    Public Shared Function Carregar_Guia(CPs As List(Of String)) As Classes.EtiquetaPDFReturn
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Dim dt = adp_aux.Ver_Cartas_Porte_Guia(CPs)
        Return TransReports.Gerar.GerarGuiaEsperaLevantamento(dt)
    End Function

    Public Shared Function getEstafetaEntregas(Estafeta As String) As Classes.EtiquetaPDFReturn
        Dim dt = DAL.dalCartas_Porte.GetInstance.getEstafetaEntregas(Estafeta)
        ' A missing or empty table throws instead of rendering a blank guide, so callers must
        ' handle the exception for a courier with no deliveries.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Throw New Exception("Não existem entregas para o estafeta.")
        End If
        Return TransReports.Gerar.GerarGuiaEsperaLevantamento(dt)
    End Function

    ''' <summary>
    ''' Same empty check as getEstafetaEntregas, but over all of the courier's deliveries on Data.
    ''' </summary>
    Public Shared Function getEstafetaEntregasTodasDia(Estafeta As String, Data As DateTime) As Classes.EtiquetaPDFReturn
        Dim dt = DAL.dalCartas_Porte.GetInstance.getEstafetaEntregasTodasDia(Estafeta, Data)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Throw New Exception("Não existem entregas para o estafeta.")
        End If
        Return TransReports.Gerar.GerarGuiaEsperaLevantamento(dt)
    End Function
    Public Shared Function verCartasPorteAnulasFaturacao(CartasPorte As List(Of String)) As List(Of String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.verCartasPorteAnulasFaturacao(CartasPorte)
    End Function

    Public Shared Sub RegistarExportacao(IDs As List(Of String))
        adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.RegistarExportacao(IDs)
    End Sub

    Public Shared Sub RegistarFaturacao(Cartas_Porte As List(Of Classes.clsCartas_Porte))
        adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.RegistarFaturacao(Cartas_Porte)
    End Sub

    ''' <summary>
    ''' Calls the same DAL RegistarExportacao as RegistarExportacao above, so both record the IDs in
    ''' the same way.
    ''' </summary>
    Public Shared Sub RegistarRecolhaExportacao(IDs As List(Of String))
        adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.RegistarExportacao(IDs)
    End Sub
    ''' <summary>
    ''' BarCode is passed to the DAL as scanned, with no parsing here.
    ''' </summary>
    Public Shared Sub RegistarPicagem(BarCode As String, Operador As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.RegistarPicagem(BarCode, Operador)
    End Sub
    Public Shared Sub AnularExportacao(Serie As String, Carta_Porte As Integer, Operador As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.AnularExportacao(Serie, Carta_Porte, Operador)
    End Sub
    Public Shared Sub AnularCartaPorteCOD(Serie As String, Carta_Porte As Integer, Operador As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.AnularCartaPorteCOD(Serie, Carta_Porte, Operador)
    End Sub

    Public Shared Sub AdicionarCartaPorteCOD(Serie As String, Carta_Porte As Integer, Valor As Decimal, Operador As String)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.AdicionarCartaPorteCOD(Serie, Carta_Porte, Valor, Operador)
    End Sub
    Public Shared Function TrackingClienteReferencia(Cliente As String, Referencia As String) As List(Of Classes.clsCP_Estados)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.TrackingClienteReferencia(Cliente, Referencia)
    End Function

    Public Shared Function TrackingClienteAWB(Cliente As String, AWB As String) As List(Of Classes.clsCP_Estados)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.TrackingClienteAWB(Cliente, AWB)
    End Function

    Public Shared Function TrackingAWBCodigoPostal(AWB As String, CodigoPostal As String) As List(Of Classes.clsCP_Estados)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.TrackingAWBCodigoPostal(AWB, CodigoPostal)
    End Function

    ''' <summary>
    ''' Returns a single TrackingCartaPorte found from number, postcode, reference and client. The
    ''' overload below returns a list of states for an AWB alone.
    ''' </summary>
    Public Shared Function TrackingAWB(CP As String, CodigoPostal As String, Referencia As String, Cliente As String) As Classes.TrackingCartaPorte
        Return DAL.dalCartas_Porte.GetInstance.TrackingAWB(CP, CodigoPostal, Referencia, Cliente)
    End Function

    Public Shared Function TrackingAWB(AWB As String) As List(Of Classes.clsCP_Estados)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.TrackingAWB(AWB)
    End Function
    Public Shared Function TrackingAWBReferencia(AWB As String, Referencia As String) As List(Of Classes.clsCP_Estados)
        BLL.bllCartas_Porte.adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.TrackingAWBReferencia(AWB, Referencia)
    End Function

    Public Shared Function ListaPorNotificar(Cliente As String) As List(Of Classes.NotificacaoTracking)
        adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.ListaPorNotificar(Cliente)
    End Function
    ''' <summary>
    ''' Takes AWB GUIDs, unlike the string numbers the tracking lookups above use.
    ''' </summary>
    Public Shared Sub RegistarNotificacao(AWBs As List(Of Guid))
        adp_aux = DAL.dalCartas_Porte.GetInstance
        adp_aux.RegistarNotificacao(AWBs)
    End Sub
    Public Shared Function verificaCartasPorteEstado(CartasPorte As List(Of String)) As List(Of Classes.CartaPorteEstado)
        adp_aux = DAL.dalCartas_Porte.GetInstance
        Return adp_aux.verificaCartasPorteEstado(CartasPorte)
    End Function

    ''' <summary>
    ''' Reads the day's pickup records straight from the DAL singleton without touching adp_aux.
    ''' </summary>
    Public Shared Function getCartasPorteRecolhidas(Dia As Date) As Classes.RegistoPicagens

        Return DAL.dalCartas_Porte.GetInstance.getCartasPorteRecolhidas(Dia)

    End Function

End Class
