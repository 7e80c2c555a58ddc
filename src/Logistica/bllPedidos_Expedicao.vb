' Business layer for shipping requests (clsPedido_Expedicao). It validates a request's client,
' address and boxes before insert or update. Everything else goes straight to
' dalPedidos_Expedicao, including reads, state and send tracking, box registration and automatic
' creation. The report method loads data from the data layer and hands it to Gerar for PDF output.
' Each method fetches the data-layer instance anew, so the calls have no order dependency.
Imports DAL.Logistica
Imports Classes
Imports Classes.Logistica
Imports TransReports
Namespace Logistica
Public Class bllPedidos_Expedicao
    Inherits BLL.bllBase

    ''' <summary>
    ''' Holds the last data-layer instance fetched. Each method assigns it just before use, so no
    ''' method relies on a value left by an earlier call.
    ''' </summary>
    Private Shared adp_aux As DAL.Logistica.dalPedidos_Expedicao

    ''' <summary>
    ''' Gathers every message, then throws once, and otherwise returns True; it never returns False.
    ''' A missing client object and a client with an empty Username give the same message.
    ''' </summary>
    Public Shared Function Valida(umPedido_Expedicao As clsPedido_Expedicao) As Boolean

        Dim Erro As String = ""

        If umPedido_Expedicao.Cliente Is Nothing Then
            Erro = Erro & "Tem de especificar o cliente." + vbCrLf
        Else
            If String.IsNullOrEmpty(umPedido_Expedicao.Cliente.Username) Then Erro = Erro & "Tem de especificar o cliente." + vbCrLf
        End If

        If umPedido_Expedicao.Morada Is Nothing Then
            Erro = Erro & "Tem de especificar a morada." + vbCrLf
        Else
            ' The address is checked separately by bllMoradas.Valida. Nothing from that call is
            ' added to Erro, and its Boolean result is not used here.
            bllMoradas.Valida(umPedido_Expedicao.Morada)
        End If

        ' Both Nothing and an empty list are rejected, so a request needs at least one
        ' LocalizadorNCaixas entry.
        If umPedido_Expedicao.LocalizadorNCaixas Is Nothing OrElse umPedido_Expedicao.LocalizadorNCaixas.Count = 0 Then
            Erro = Erro & "Tem de especificar pelo menos 1 caixa" + vbCrLf
        Else
            For Each loc As clsLocalizadorNCaixas In umPedido_Expedicao.LocalizadorNCaixas
                ' Adds one message for each blank localizador, so two blank entries repeat the
                ' message.
                If String.IsNullOrEmpty(loc.Localizador) Then
                    Erro = Erro & "Tem de especificar o localizador." + vbCrLf
                End If
            Next
        End If

        If Erro <> "" Then Throw New System.Exception(Erro)

        Return True

    End Function

    Public Shared Sub Inserir(ByVal umPedido_Expedicao As clsPedido_Expedicao)
        If Valida(umPedido_Expedicao) Then
            adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
            adp_aux.Inserir(umPedido_Expedicao)
        End If
    End Sub

    Public Shared Sub Inserir(ByVal PedidosExpedicao As List(Of clsPedido_Expedicao))
        ' All requests are validated first. The first invalid one throws, and no request in the
        ' list is inserted.
        PedidosExpedicao.ForEach(Sub(x) Valida(x))

        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()

        adp_aux.Inserir(PedidosExpedicao)
    End Sub

    Public Shared Sub Eliminar(Pedido_Expedicao As System.Guid)

        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
        adp_aux.Eliminar(Pedido_Expedicao)

    End Sub

    Public Shared Sub Alterar(umPedido_Expedicao As clsPedido_Expedicao)
        If bllPedidos_Expedicao.Valida(umPedido_Expedicao) Then
            adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
            adp_aux.Alterar(umPedido_Expedicao)
        End If
    End Sub

    Public Shared Function Lista() As List(Of Classes.Logistica.clsPedido_Expedicao)

        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()

        Return adp_aux.Lista()

    End Function

    Public Shared Function Ficha(Pedido_Expedicao As System.Guid) As clsPedido_Expedicao

        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()

        Return adp_aux.Ficha(Pedido_Expedicao)

    End Function

    ''' <summary>
    ''' Overload of Ficha keyed by the request's Int64 number instead of its Guid.
    ''' </summary>
    Public Shared Function Ficha(Numero As Int64) As clsPedido_Expedicao

        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()

        Return adp_aux.Ficha(Numero)

    End Function

    Public Shared Function ReportPDF(Pedido_Expedicao As System.Guid) As EtiquetaPDFReturn

        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()

        ' Loads the report data for the request from the data layer and passes it to Gerar to
        ' produce the PDF.
        Return Gerar.GerarPedidoExpedicaoReportPDF(adp_aux.Report(Pedido_Expedicao))

    End Function

    Public Shared Function RegistarCaixa(ByVal PedidoExpedicao As System.Guid, ByVal Barcode As String, ByVal Carta_Porte As String) As clsCaixa
        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()

        Return adp_aux.RegistarCaixa(PedidoExpedicao, Barcode, Carta_Porte)
    End Function

    ''' <summary>
    ''' Filters by state and client for a single day. The next overload takes a start and end date
    ''' instead.
    ''' </summary>
    Public Shared Function Lista(Estado As enumPedidoExpedicaoEstado, Dia As Date, Cliente As String) As List(Of Classes.Logistica.clsPedido_Expedicao)

        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()

        Return adp_aux.Lista(Estado, Dia, Cliente)

    End Function

    Public Shared Function Lista(Estado As enumPedidoExpedicaoEstado, DataInicio As Date, Datafim As Date, Cliente As String) As List(Of Classes.Logistica.clsPedido_Expedicao)

        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()

        Return adp_aux.Lista(Estado, DataInicio, Datafim, Cliente)

    End Function

    Public Shared Function NumeroPedidosSemExpedicao() As Integer
        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
        Return adp_aux.NumeroPedidosSemExpedicao()
    End Function


    ''' <summary>
    ''' Read side of a pair with setPedidosExpedicaoSendData; both calls go straight to the data
    ''' layer.
    ''' </summary>
    Public Shared Function getPedidosExpedicaoNotSend(ByVal Cliente As String) As List(Of PedidosExpedicaoCartaPorteCaixas)
        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
        Return adp_aux.getPedidosExpedicaoNotSend(Cliente)
    End Function

    Public Shared Sub setPedidosExpedicaoSendData(ByVal Cliente As String, ByVal PedidosExpedicao As List(Of Guid))
        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
        adp_aux.setPedidosExpedicaoSendData(Cliente, PedidosExpedicao)
    End Sub

    ''' <summary>
    ''' Read side of a pair with setEstadosSendData, which takes the state list with no client
    ''' argument.
    ''' </summary>
    Public Shared Function getEstadosNotSend(ByVal Cliente As String) As List(Of PedidoExpedicaoEstado)
        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
        Return adp_aux.getEstadosNotSend(Cliente)
    End Function

    Public Shared Sub setEstadosSendData(ByVal Estados As List(Of PedidoExpedicaoEstado))
        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
        adp_aux.setEstadosSendData(Estados)
    End Sub

    Public Shared Function Historico(ByVal Cliente As String, ByVal Inicio As Date, ByVal Fim As Date, ByVal Empresa As String, ByVal Servicos As List(Of String)) As List(Of PedidoExpedicaoHistorico)
        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
        Return adp_aux.Historico(Cliente, Inicio, Fim, Empresa, Servicos)
    End Function


    Public Shared Function getPedidoExpedicaoReferencia(ByVal Cliente As String, ByVal Referencia As String) As Int64
        adp_aux = DAL.Logistica.dalPedidos_Expedicao.GetInstance()
        Return adp_aux.getPedidoExpedicaoReferencia(Cliente, Referencia)

    End Function

    Public Shared Function NextCode() As Int64
        Return dalPedidos_Expedicao.GetInstance.NextCode()
    End Function

    ''' <summary>
    ''' Passes the request Guid and Operador straight to the data layer, with no validation at this
    ''' level.
    ''' </summary>
    Public Shared Sub Finalizar(ByVal PedidoExpedicao As Guid, ByVal Operador As String)
        dalPedidos_Expedicao.GetInstance().Finalizar(PedidoExpedicao, Operador)
    End Sub

    ''' <summary>
    ''' Automatic inserts skip Valida and go directly to the data layer, which returns the result
    ''' object.
    ''' </summary>
    Public Shared Function InserirPedidoExpedicaoAutomatico(ByVal umPedido As PedidoExpedicaoAutomatico) As PedidoExpedicaoAutomaticoReturn
        Return dalPedidos_Expedicao.GetInstance().InserirPedidoExpedicaoAutomatico(umPedido)
    End Function

End Class
End Namespace
