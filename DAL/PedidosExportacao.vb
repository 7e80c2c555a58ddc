''' <summary>
''' Requests to export waybills (PedidosExportacao, numbered here, with their waybills in
''' PedidosExportacaoCartas): waiting until DataEnvio is set, in error while Erros holds text.
''' </summary>
Public Class PedidosExportacao
    Inherits dalBase

    Private Shared ReadOnly Instancia As New PedidosExportacao

    Public Shared Function GetInstance() As PedidosExportacao
        Return Instancia
    End Function

    Private Shared Function Pedidos(Condicao As String, ParamArray args As Object()) As List(Of PedidoExportacao)
        Dim lst = ListaDe(Of PedidoExportacao)("SELECT * FROM PedidosExportacao WHERE " & Condicao & " ORDER BY Pedido", args)
        lst.ForEach(Sub(p) p.CartasPorte = Textos("SELECT CartaPorte FROM PedidosExportacaoCartas WHERE Pedido = @Pedido ORDER BY CartaPorte", p))
        Return lst
    End Function

    Private Shared Sub Gravar(umPedido As PedidoExportacao, CartasPorte As List(Of String))
        Dim novo As New PedidoExportacao With {.Pedido = ProximoValor("PedidosExportacao"), .Modelo = umPedido.Modelo, .Empresa = umPedido.Empresa,
                                               .Operador = umPedido.Operador, .Data = Now, .CartasPorte = CartasPorte}
        Executar("INSERT INTO PedidosExportacao (Pedido, Modelo, Empresa, Operador, Data) VALUES (@Pedido, @Modelo, @Empresa, @Operador, @Data)", novo)
        CartasPorte.ForEach(Sub(c) Executar("INSERT INTO PedidosExportacaoCartas (Pedido, CartaPorte) VALUES (@Pedido, @CartaPorte)", "Pedido", novo.Pedido, "CartaPorte", c))
        If umPedido.Pedido = 0 Then umPedido.Pedido = novo.Pedido
    End Sub

    ''' <summary>One request for all the waybills; its number is set on umPedido.</summary>
    Public Sub Inserir(umPedido As PedidoExportacao)
        EmTransacao(Sub() Gravar(umPedido, umPedido.CartasPorte))
    End Sub

    ''' <summary>One request per waybill; umPedido gets the first number.</summary>
    Public Sub InserirPedidos(umPedido As PedidoExportacao)
        EmTransacao(Sub() umPedido.CartasPorte.ForEach(Sub(c) Gravar(umPedido, New List(Of String) From {c})))
    End Sub

    Public Sub RegistarEnvio(Pedido As Long)
        Executar("UPDATE PedidosExportacao SET DataEnvio = @Agora, Erros = NULL WHERE Pedido = @Pedido", "Agora", Now, "Pedido", Pedido)
    End Sub

    Public Function getPedidosExportacaoHistorico(dia As Date) As List(Of PedidoExportacao)
        Return Pedidos("date(Data) = date(@dia)", "dia", dia)
    End Function

    Public Function getPedidosExportacaoPorExportar(emErro As Boolean) As List(Of PedidoExportacao)
        Return Pedidos("DataEnvio IS NULL AND (Erros IS NOT NULL) = @emErro", "emErro", emErro)
    End Function

    Public Sub registarPedidosExportacaoErros(umPedido As PedidoExportacao)
        Executar("UPDATE PedidosExportacao SET Erros = @Erros WHERE Pedido = @Pedido", umPedido)
    End Sub

    ''' <summary>Marks the company's waiting requests without errors as exported.</summary>
    Public Sub ExportacaoAutomatica(Empresa As String)
        Executar("UPDATE PedidosExportacao SET DataEnvio = @Agora WHERE Empresa = @Empresa AND DataEnvio IS NULL AND Erros IS NULL", "Agora", Now, "Empresa", Empresa)
    End Sub

    ''' <summary>Splits a waiting request into one request per waybill: the first stays, each other moves to a new request.</summary>
    Public Sub Separar(Pedido As Long)
        EmTransacao(Sub()
                        Dim umPedido = Pedidos("Pedido = @Pedido AND DataEnvio IS NULL", "Pedido", Pedido).FirstOrDefault()
                        If umPedido Is Nothing Then Return
                        For Each c In umPedido.CartasPorte.Skip(1)
                            Executar("DELETE FROM PedidosExportacaoCartas WHERE Pedido = @Pedido AND CartaPorte = @CartaPorte", "Pedido", Pedido, "CartaPorte", c)
                            Gravar(umPedido, New List(Of String) From {c})
                        Next
                    End Sub)
    End Sub

End Class
