' Validates export requests before handing them to the data layer, and passes sending, history,
' pending, error, automatic-export and splitting calls through unchanged. Each data-layer call
' uses a freshly fetched instance, either stored in the shared adp_aux field or used directly.
Imports DAL
Imports Classes

Public Class PedidosExportacao
    Inherits bllBase

    Shared adp_aux As DAL.PedidosExportacao

    ''' <summary>
    ''' Gathers every failed check into one message, one line each, and throws once. For example, a
    ''' request with no operator and an empty waybill list throws with both lines. A Nothing
    ''' CartasPorte list and an empty one both count as missing.
    ''' </summary>
    Public Shared Function Valida(umPedido As PedidoExportacao) As Boolean
        Dim sErros As String = ""

        If String.IsNullOrEmpty(umPedido.Modelo.ToString) Then sErros &= "O modelo de exportação não foi definido." & vbNewLine
        If String.IsNullOrEmpty(umPedido.Operador) Then sErros &= "O operador não foi definido." & vbNewLine

        If umPedido.CartasPorte Is Nothing OrElse umPedido.CartasPorte.Count = 0 Then
            sErros &= "Não existem cartas de porte para exportar." & vbNewLine
        End If

        If sErros <> "" Then
            Throw New Exception(sErros)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Valida either returns True or throws, so the insert runs exactly when validation passes, and
    ''' a failure reaches the caller as the thrown exception.
    ''' </summary>
    Public Shared Sub Inserir(ByVal umPedido As Classes.PedidoExportacao)
        If Valida(umPedido) Then
            adp_aux = DAL.PedidosExportacao.GetInstance
            adp_aux.Inserir(umPedido)
        End If
    End Sub

    Public Shared Sub InserirPedidos(ByVal umPedido As Classes.PedidoExportacao)
        If Valida(umPedido) Then
            DAL.PedidosExportacao.GetInstance.InserirPedidos(umPedido)
        End If
    End Sub

    Public Shared Sub RegistarEnvio(ByVal Pedido As Long)
        adp_aux = DAL.PedidosExportacao.GetInstance
        adp_aux.RegistarEnvio(Pedido)
    End Sub

    Public Shared Function getPedidosExportacaoHistorico(ByVal dia As Date) As List(Of Classes.PedidoExportacao)
        adp_aux = DAL.PedidosExportacao.GetInstance
        Return adp_aux.getPedidosExportacaoHistorico(dia)
    End Function

    ''' <summary>
    ''' emErro defaults to False and is passed to the data layer unchanged, together deciding which
    ''' pending requests come back.
    ''' </summary>
    Public Shared Function getPedidosExportacaoPorExportar(Optional emErro As Boolean = False) As List(Of Classes.PedidoExportacao)
        adp_aux = DAL.PedidosExportacao.GetInstance
        Return adp_aux.getPedidosExportacaoPorExportar(emErro)
    End Function

    Public Shared Sub registarPedidosExportacaoErros(ByVal umPedido As Classes.PedidoExportacao)
        adp_aux = DAL.PedidosExportacao.GetInstance
        adp_aux.registarPedidosExportacaoErros(umPedido)
    End Sub

    Public Shared Sub ExportacaoAutomatica(ByVal Empresa As String)
        adp_aux = DAL.PedidosExportacao.GetInstance
        adp_aux.ExportacaoAutomatica(Empresa)
    End Sub

    Public Shared Sub Separar(Pedido As Long)
        adp_aux = DAL.PedidosExportacao.GetInstance
        adp_aux.Separar(Pedido)
    End Sub

End Class
