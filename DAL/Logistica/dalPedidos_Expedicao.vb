Namespace Logistica

    ''' <summary>
    ''' Dispatch orders (Pedidos_Expedicao), their locator lines, delivery address and state history
    ''' (Pedidos_Expedicao_Estados, DataEnvio set once reported to the client). A box leaves stock when
    ''' it is scanned into an order (Caixas.Pedido_Expedicao, DataSaida).
    ''' </summary>
    Public Class dalPedidos_Expedicao
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New dalPedidos_Expedicao

        Public Shared Function GetInstance() As dalPedidos_Expedicao
            Return Instancia
        End Function

        ''' <summary>
        ''' The role under which an order's delivery address is stored through dalOperacoes, and
        ''' matched in Report's join on MoradasLogistica.Papel.
        ''' </summary>
        Private Const Papel As String = "Entrega"

        ''' <summary>
        ''' Condicao is joined into the SQL as text, so callers pass fixed fragments and bind values
        ''' through args. Each order costs two further reads: its address and its locator lines.
        ''' </summary>
        Private Shared Function Pedidos(Condicao As String, ParamArray args As Object()) As List(Of Classes.Logistica.clsPedido_Expedicao)
            Dim dt = Tabela("SELECT * FROM Pedidos_Expedicao WHERE " & Condicao & " ORDER BY Numero", args)
            ' The Cliente column holds a username, while the object's Cliente is a
            ' clsUtilizadores. The column is therefore renamed before mapping, and the object is
            ' built below.
            dt.Columns("Cliente").ColumnName = "Username"
            Dim lst As New List(Of Classes.Logistica.clsPedido_Expedicao)
            For Each linha As DataRow In dt.Rows
                Dim umPedido = Mapear(Of Classes.Logistica.clsPedido_Expedicao)(linha)
                ' A null client leaves Cliente as Mapear set it; otherwise only Username is
                ' filled.
                If Not IsDBNull(linha("Username")) Then umPedido.Cliente = New clsUtilizadores With {.Username = CStr(linha("Username"))}
                umPedido.Morada = dalOperacoes.Morada(umPedido.Pedido_Expedicao, Papel)
                umPedido.LocalizadorNCaixas = Localizadores(umPedido.Pedido_Expedicao).Rows.Cast(Of DataRow)().Select(Function(l) Mapear(Of Classes.Logistica.clsLocalizadorNCaixas)(l)).ToList()
                lst.Add(umPedido)
            Next
            Return lst
        End Function

        ''' <summary>The order's locator lines; Picadas counts the boxes scanned into the order so far.</summary>
        Private Shared Function Localizadores(Pedido_Expedicao As Guid) As DataTable
            ' A line asking 5 boxes of locator L1, with 3 boxes of L1 already in the order, reads
            ' NCaixas 5 and Picadas 3.
            Return Tabela("SELECT l.Localizador, l.NCaixas, (SELECT COUNT(*) FROM Caixas c WHERE c.Pedido_Expedicao = l.Pedido_Expedicao " &
                          "AND c.Localizador = l.Localizador) AS Picadas FROM Pedidos_Expedicao_Localizadores l WHERE l.Pedido_Expedicao = @Pedido_Expedicao",
                          "Pedido_Expedicao", Pedido_Expedicao)
        End Function

        Private Shared Sub RegistarEstado(Pedido_Expedicao As Guid, Estado As Classes.Logistica.enumPedidoExpedicaoEstado, Operador As String)
            ' Appends one history row with DataEnvio null, so getEstadosNotSend reports it until
            ' setEstadosSendData stamps it. Operador may be Nothing.
            Executar("INSERT INTO Pedidos_Expedicao_Estados (Pedido_Expedicao, Estado, Data, Operador) VALUES (@Pedido_Expedicao, @Estado, @Agora, @Operador)",
                     "Pedido_Expedicao", Pedido_Expedicao, "Estado", Estado, "Agora", Now, "Operador", Operador)
        End Sub

        Private Shared Sub GravarLinhas(umPedido As Classes.Logistica.clsPedido_Expedicao)
            ' Replaces rather than merges. The address is saved, all locator lines of the order
            ' are deleted, and the current LocalizadorNCaixas are inserted, so a line removed from
            ' the object disappears. Inserir and Alterar call it inside EmTransacao.
            dalOperacoes.GravarMorada(umPedido.Pedido_Expedicao, Papel, umPedido.Morada)
            Executar("DELETE FROM Pedidos_Expedicao_Localizadores WHERE Pedido_Expedicao = @Pedido_Expedicao", umPedido)
            For Each umLocalizador In umPedido.LocalizadorNCaixas
                Executar("INSERT INTO Pedidos_Expedicao_Localizadores (Pedido_Expedicao, Localizador, NCaixas) VALUES (@Pedido_Expedicao, @Localizador, @NCaixas)",
                         "Pedido_Expedicao", umPedido.Pedido_Expedicao, umLocalizador)
            Next
        End Sub

        ''' <summary>Stores a new order in state Novo; an order without a key or number gets them here.</summary>
        Public Sub Inserir(umPedido_Expedicao As Classes.Logistica.clsPedido_Expedicao)
            EmTransacao(Sub()
                            ' The key and number are written back to the object, which
                            ' InserirPedidoExpedicaoAutomatico reads after the call. A non-zero
                            ' Numero is kept as given.
                            If umPedido_Expedicao.Pedido_Expedicao = Guid.Empty Then umPedido_Expedicao.Pedido_Expedicao = Guid.NewGuid()
                            If umPedido_Expedicao.Numero = 0 Then umPedido_Expedicao.Numero = NextCode()
                            ' Any Estado on the object is overwritten, so a new order always
                            ' starts as Novo. That state is recorded in the history after the
                            ' lines are saved.
                            umPedido_Expedicao.Estado = Classes.Logistica.enumPedidoExpedicaoEstado.Novo
                            ' Cliente must be set, because its Username is read for @Username.
                            ' Data is the insert time; the other values come from the object.
                            Executar("INSERT INTO Pedidos_Expedicao (Pedido_Expedicao, Numero, Cliente, Referencia, Empresa, Servico, Estado, Data, Observacoes, Operador) " &
                                     "VALUES (@Pedido_Expedicao, @Numero, @Username, @Referencia, @Empresa, @Servico, @Estado, @Agora, @Observacoes, @Operador)",
                                     "Username", umPedido_Expedicao.Cliente.Username, "Agora", Now, umPedido_Expedicao)
                            GravarLinhas(umPedido_Expedicao)
                            RegistarEstado(umPedido_Expedicao.Pedido_Expedicao, umPedido_Expedicao.Estado, umPedido_Expedicao.Operador)
                        End Sub)
        End Sub

        Public Sub Inserir(PedidosExpedicao As List(Of Classes.Logistica.clsPedido_Expedicao))
            ' Each order goes through the single-order Inserir, whose own EmTransacao call runs
            ' inside this one.
            EmTransacao(Sub() PedidosExpedicao.ForEach(Sub(x) Inserir(x)))
        End Sub

        Public Sub Eliminar(Pedido_Expedicao As Guid)
            EmTransacao(Sub()
                            ' The child tables are deleted before the order row. The address is
                            ' then cleared by saving Nothing under the same role.
                            For Each nome In {"Pedidos_Expedicao_Localizadores", "Pedidos_Expedicao_Estados", "Pedidos_Expedicao"}
                                Executar("DELETE FROM " & nome & " WHERE Pedido_Expedicao = @Pedido_Expedicao", "Pedido_Expedicao", Pedido_Expedicao)
                            Next
                            dalOperacoes.GravarMorada(Pedido_Expedicao, Papel, Nothing)
                        End Sub)
        End Sub

        Public Sub Alterar(umPedido_Expedicao As Classes.Logistica.clsPedido_Expedicao)
            EmTransacao(Sub()
                            ' Numero, Estado, Data and Operador keep their stored values. Only the
                            ' client, the text fields and, through GravarLinhas, the lines change.
                            Executar("UPDATE Pedidos_Expedicao SET Cliente = @Username, Referencia = @Referencia, Empresa = @Empresa, Servico = @Servico, " &
                                     "Observacoes = @Observacoes WHERE Pedido_Expedicao = @Pedido_Expedicao", "Username", umPedido_Expedicao.Cliente.Username, umPedido_Expedicao)
                            GravarLinhas(umPedido_Expedicao)
                        End Sub)
        End Sub

        Public Function Lista() As List(Of Classes.Logistica.clsPedido_Expedicao)
            ' 1 = 1 fills the WHERE clause that Pedidos always writes, so every order is returned,
            ' in number order.
            Return Pedidos("1 = 1")
        End Function

        Public Function Ficha(Pedido_Expedicao As Guid) As Classes.Logistica.clsPedido_Expedicao
            Return Pedidos("Pedido_Expedicao = @Pedido_Expedicao", "Pedido_Expedicao", Pedido_Expedicao).FirstOrDefault()
        End Function

        Public Function Ficha(Numero As Long) As Classes.Logistica.clsPedido_Expedicao
            Return Pedidos("Numero = @Numero", "Numero", Numero).FirstOrDefault()
        End Function

        ''' <summary>Tables Pedido (the order and its address), Localizadores and Caixas (the boxes scanned into it).</summary>
        Public Function Report(Pedido_Expedicao As Guid) As DataSet
            Dim ds As New DataSet("PedidoExpedicao")
            ' The LEFT JOIN keeps an order without an address as one row with null address fields.
            ' An unknown key gives an empty Pedido table.
            Dim pedido = Tabela("SELECT p.Numero, p.Cliente, p.Referencia, p.Data, p.Empresa, p.Servico, p.Observacoes, m.Nome, m.Morada1, m.CodigoPostal, " &
                                "m.Cidade, m.Pais, m.Telefone FROM Pedidos_Expedicao p LEFT JOIN MoradasLogistica m ON m.Dono = p.Pedido_Expedicao AND m.Papel = @Papel " &
                                "WHERE p.Pedido_Expedicao = @Pedido_Expedicao", "Pedido_Expedicao", Pedido_Expedicao, "Papel", Papel)
            pedido.TableName = "Pedido"
            Dim linhas = Localizadores(Pedido_Expedicao)
            linhas.TableName = "Localizadores"
            Dim caixas = Tabela("SELECT Barcode, Localizador, Carta_Porte, DataSaida FROM Caixas WHERE Pedido_Expedicao = @Pedido_Expedicao ORDER BY Localizador, Barcode",
                                "Pedido_Expedicao", Pedido_Expedicao)
            caixas.TableName = "Caixas"
            ' Each table was named before being added, which gives the DataSet its Pedido,
            ' Localizadores and Caixas tables.
            ds.Tables.AddRange({pedido, linhas, caixas})
            Return ds
        End Function

        ''' <summary>Takes a box in stock with this barcode out into the order, under the waybill, and returns it; the order goes to EmPreparacao.</summary>
        Public Function RegistarCaixa(PedidoExpedicao As Guid, Barcode As String, Carta_Porte As String) As Classes.Logistica.clsCaixa
            ' Only a box still in stock and belonging to the order's own client is accepted. LIMIT
            ' 1 picks a single box when several in stock share the barcode. An unknown order
            ' yields no client, and so no box.
            Dim umaCaixa = dalCaixas.Caixas("SELECT * FROM Caixas WHERE Barcode = @Barcode AND DataSaida IS NULL AND Cliente = " &
                "(SELECT Cliente FROM Pedidos_Expedicao WHERE Pedido_Expedicao = @PedidoExpedicao) LIMIT 1", "Barcode", Barcode, "PedidoExpedicao", PedidoExpedicao).FirstOrDefault()
            If umaCaixa Is Nothing Then Throw New Exception("A caixa " & Barcode & " não está em stock.")
            EmTransacao(Sub()
                            ' Once DataSaida is set, the box is out of stock: Filtros, the stock
                            ' counts and the Posicoes queries no longer see it as in stock.
                            Executar("UPDATE Caixas SET Pedido_Expedicao = @PedidoExpedicao, Carta_Porte = @Carta_Porte, DataSaida = @Agora WHERE Caixa = @Caixa",
                                     "PedidoExpedicao", PedidoExpedicao, "Carta_Porte", Carta_Porte, "Agora", Now, "Caixa", umaCaixa.Caixa)
                            ' The state moves only from Novo to EmPreparacao, and the result
                            ' counts the rows changed. So the history gets one EmPreparacao row on
                            ' the first box, and none on later boxes or from other states.
                            If Executar("UPDATE Pedidos_Expedicao SET Estado = @EmPreparacao WHERE Pedido_Expedicao = @PedidoExpedicao AND Estado = @Novo",
                                        "EmPreparacao", Classes.Logistica.enumPedidoExpedicaoEstado.EmPreparacao, "Novo", Classes.Logistica.enumPedidoExpedicaoEstado.Novo,
                                        "PedidoExpedicao", PedidoExpedicao) > 0 Then
                                RegistarEstado(PedidoExpedicao, Classes.Logistica.enumPedidoExpedicaoEstado.EmPreparacao, Nothing)
                            End If
                        End Sub)
            ' Read again so that the returned box carries the order, waybill and exit time just
            ' written.
            Return dalCaixas.Caixas("SELECT * FROM Caixas WHERE Caixa = @Caixa", "Caixa", umaCaixa.Caixa).First()
        End Function

        Public Function Lista(Estado As Classes.Logistica.enumPedidoExpedicaoEstado, Dia As Date, Cliente As String) As List(Of Classes.Logistica.clsPedido_Expedicao)
            ' Uses the same day for both bounds, so the whole day counts, whatever the time in
            ' Dia.
            Return Lista(Estado, Dia, Dia, Cliente)
        End Function

        Public Function Lista(Estado As Classes.Logistica.enumPedidoExpedicaoEstado, DataInicio As Date, Datafim As Date, Cliente As String) As List(Of Classes.Logistica.clsPedido_Expedicao)
            ' date() drops the time, so both bounds are whole days and inclusive. A null or empty
            ' Cliente keeps all clients.
            Return Pedidos("Estado = @Estado AND date(Data) BETWEEN date(@DataInicio) AND date(@Datafim) AND (IFNULL(@Cliente, '') = '' OR Cliente = @Cliente)",
                           "Estado", Estado, "DataInicio", DataInicio, "Datafim", Datafim, "Cliente", Cliente)
        End Function

        Public Function NumeroPedidosSemExpedicao() As Integer
            ' Counts orders in any state other than Expedido, including Novo and EmPreparacao.
            Return CInt(Escalar("SELECT COUNT(*) FROM Pedidos_Expedicao WHERE Estado <> @Expedido", "Expedido", Classes.Logistica.enumPedidoExpedicaoEstado.Expedido))
        End Function

        ''' <summary>Per dispatched order not yet reported to the client and per waybill: the barcodes of its boxes.</summary>
        Public Function getPedidosExpedicaoNotSend(Cliente As String) As List(Of Classes.Logistica.PedidosExpedicaoCartaPorteCaixas)
            Dim lst As New List(Of Classes.Logistica.PedidosExpedicaoCartaPorteCaixas)
            ' Because of the inner join, dispatched orders with no boxes are not returned.
            For Each linha As DataRow In Tabela("SELECT p.Pedido_Expedicao, p.Referencia, c.Carta_Porte, c.Barcode FROM Pedidos_Expedicao p " &
                                                "JOIN Caixas c ON c.Pedido_Expedicao = p.Pedido_Expedicao WHERE p.Cliente = @Cliente AND p.Estado = @Expedido " &
                                                "AND p.DataEnvio IS NULL ORDER BY p.Numero, c.Carta_Porte, c.Barcode",
                                                "Cliente", Cliente, "Expedido", Classes.Logistica.enumPedidoExpedicaoEstado.Expedido).Rows
                ' Rows come sorted by order number and waybill. The first row of each (order,
                ' waybill) pair becomes the entry, and every row adds its barcode. An order with
                ' waybill W1 over 2 boxes and W2 over 1 box gives two entries, with 2 and 1
                ' barcodes.
                Dim item = Mapear(Of Classes.Logistica.PedidosExpedicaoCartaPorteCaixas)(linha)
                Dim existente = lst.Find(Function(x) x.Pedido_Expedicao = item.Pedido_Expedicao AndAlso x.Carta_Porte = item.Carta_Porte)
                If existente Is Nothing Then
                    existente = item
                    lst.Add(item)
                End If
                existente.Caixas.Add(CStr(linha("Barcode")))
            Next
            Return lst
        End Function

        Public Sub setPedidosExpedicaoSendData(Cliente As String, PedidosExpedicao As List(Of Guid))
            ' Restricted to the client, so keys of other clients' orders in the list change
            ' nothing.
            Executar("UPDATE Pedidos_Expedicao SET DataEnvio = @Agora WHERE Cliente = @Cliente AND Pedido_Expedicao IN (@PedidosExpedicao)",
                     "Agora", Now, "Cliente", Cliente, "PedidosExpedicao", PedidosExpedicao)
        End Sub

        Public Function getEstadosNotSend(Cliente As String) As List(Of Classes.Logistica.PedidoExpedicaoEstado)
            ' Returns history rows oldest first by ID, each carrying the order's Referencia.
            Return ListaDe(Of Classes.Logistica.PedidoExpedicaoEstado)("SELECT e.ID, e.Pedido_Expedicao, p.Referencia, e.Estado, e.Data FROM Pedidos_Expedicao_Estados e " &
                "JOIN Pedidos_Expedicao p ON p.Pedido_Expedicao = e.Pedido_Expedicao WHERE p.Cliente = @Cliente AND e.DataEnvio IS NULL ORDER BY e.ID", "Cliente", Cliente)
        End Function

        Public Sub setEstadosSendData(Estados As List(Of Classes.Logistica.PedidoExpedicaoEstado))
            ' Only the IDs of the given states are used.
            Executar("UPDATE Pedidos_Expedicao_Estados SET DataEnvio = @Agora WHERE ID IN (@IDs)", "Agora", Now, "IDs", Estados.Select(Function(x) x.ID).ToList())
        End Sub

        ''' <summary>The client's orders in the period; an empty Empresa or no Servicos filter nothing.</summary>
        Public Function Historico(Cliente As String, Inicio As Date, Fim As Date, Empresa As String, Servicos As List(Of String)) As List(Of Classes.Logistica.PedidoExpedicaoHistorico)
            ' When Servicos is Nothing or empty, @NServicos is 0, which turns the IN filter off; a
            ' list of two services keeps only orders with one of them. Carta_Porte joins the
            ' distinct waybills of the order's boxes into one text, and NCaixas counts those
            ' boxes.
            Return ListaDe(Of Classes.Logistica.PedidoExpedicaoHistorico)("SELECT p.Numero, p.Referencia, p.Data, p.Estado, p.Empresa, p.Servico, " &
                "(SELECT GROUP_CONCAT(DISTINCT c.Carta_Porte) FROM Caixas c WHERE c.Pedido_Expedicao = p.Pedido_Expedicao) AS Carta_Porte, " &
                "(SELECT COUNT(*) FROM Caixas c WHERE c.Pedido_Expedicao = p.Pedido_Expedicao) AS NCaixas FROM Pedidos_Expedicao p " &
                "WHERE p.Cliente = @Cliente AND date(p.Data) BETWEEN date(@Inicio) AND date(@Fim) AND (IFNULL(@Empresa, '') = '' OR p.Empresa = @Empresa) " &
                "AND (@NServicos = 0 OR p.Servico IN (@Servicos)) ORDER BY p.Numero",
                "Cliente", Cliente, "Inicio", Inicio, "Fim", Fim, "Empresa", Empresa, "NServicos", If(Servicos Is Nothing, 0, Servicos.Count), "Servicos", Servicos)
        End Function

        ''' <summary>The number of the client's order with this reference, or 0.</summary>
        Public Function getPedidoExpedicaoReferencia(Cliente As String, Referencia As String) As Long
            ' InserirPedidoExpedicaoAutomatico treats any non-zero result as a reference already
            ' in use.
            Return CLng(Escalar("SELECT Numero FROM Pedidos_Expedicao WHERE Cliente = @Cliente AND Referencia = @Referencia", "Cliente", Cliente, "Referencia", Referencia))
        End Function

        Public Function NextCode() As Long
            ' Order numbers come from the Pedidos_Expedicao sequence of ProximoValor, which is
            ' separate from the PackingListCaixas sequence behind packing list names.
            Return ProximoValor("Pedidos_Expedicao")
        End Function

        Public Sub Finalizar(PedidoExpedicao As Guid, Operador As String)
            EmTransacao(Sub()
                            ' Sets Expedido whatever the current state, stamps DataFinalizacao and
                            ' the operator, and records the state. getPedidosExpedicaoNotSend then
                            ' picks the order up until setPedidosExpedicaoSendData stamps it.
                            Executar("UPDATE Pedidos_Expedicao SET Estado = @Expedido, DataFinalizacao = @Agora, Operador = @Operador WHERE Pedido_Expedicao = @PedidoExpedicao",
                                     "Expedido", Classes.Logistica.enumPedidoExpedicaoEstado.Expedido, "Agora", Now, "Operador", Operador, "PedidoExpedicao", PedidoExpedicao)
                            RegistarEstado(PedidoExpedicao, Classes.Logistica.enumPedidoExpedicaoEstado.Expedido, Operador)
                        End Sub)
        End Sub

        ''' <summary>
        ''' Stores an order sent by the client's system, unless its reference is already used or a locator
        ''' has fewer boxes in stock than asked; then nothing is stored and the errors are returned.
        ''' </summary>
        Public Function InserirPedidoExpedicaoAutomatico(umPedido As Classes.Logistica.PedidoExpedicaoAutomatico) As Classes.Logistica.PedidoExpedicaoAutomaticoReturn
            Dim retorno As New Classes.Logistica.PedidoExpedicaoAutomaticoReturn
            ' Every check runs before any write, and all errors are collected, not just the first.
            If getPedidoExpedicaoReferencia(umPedido.Cliente, umPedido.Referencia) <> 0 Then retorno.Erros.Add("A referência " & umPedido.Referencia & " já existe.")
            For Each umLocalizador In umPedido.LocalizadorNCaixas
                ' Counts the locator's boxes still in stock, without looking at other orders'
                ' lines. Asking 5 boxes with 3 in stock adds "O localizador L1 tem 3 caixas em
                ' stock.". A locator listed twice is checked twice against the same count.
                Dim emStock = CInt(Escalar("SELECT COUNT(*) FROM Caixas WHERE Cliente = @Cliente AND Localizador = @Localizador AND DataSaida IS NULL",
                                           "Cliente", umPedido.Cliente, "Localizador", umLocalizador.Localizador))
                If emStock < umLocalizador.NCaixas Then retorno.Erros.Add(String.Format("O localizador {0} tem {1} caixas em stock.", umLocalizador.Localizador, emStock))
            Next
            If retorno.Erros.Count > 0 Then Return retorno
            ' Numero and Pedido_Expedicao are left unset, so Inserir assigns both. Operador stays
            ' Nothing.
            Dim novo As New Classes.Logistica.clsPedido_Expedicao With {.Cliente = New clsUtilizadores With {.Username = umPedido.Cliente}, .Referencia = umPedido.Referencia,
                .Morada = umPedido.Morada, .LocalizadorNCaixas = umPedido.LocalizadorNCaixas, .Empresa = umPedido.Empresa, .Servico = umPedido.Servico, .Observacoes = umPedido.Observacoes}
            Inserir(novo)
            ' The number assigned inside Inserir is handed back. When there are errors, the method
            ' returns earlier and Numero is not set.
            retorno.Numero = novo.Numero
            Return retorno
        End Function

    End Class

End Namespace
