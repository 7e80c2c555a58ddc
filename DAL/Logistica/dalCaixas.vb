Namespace Logistica

    ''' <summary>
    ''' Boxes in the warehouse (table Caixas, one row a box; DataSaida set once it leaves) and their
    ''' packing lists (PackingLists; Entrada marks those created for a goods-in).
    ''' </summary>
    Public Class dalCaixas
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New dalCaixas

        Public Shared Function GetInstance() As dalCaixas
            Return Instancia
        End Function

        Private Const Filtros As String = "(IFNULL(@Cliente, '') = '' OR Cliente = @Cliente) AND (DataSaida IS NOT NULL) = @Saidas"

        ''' <summary>
        ''' Used here and by dalPedidos_Expedicao.RegistarCaixa. The query must return a
        ''' Posicao_Logistica column, because that column is renamed before mapping.
        ''' </summary>
        Friend Shared Function Caixas(sql As String, ParamArray args As Object()) As List(Of Classes.Logistica.clsCaixa)
            Dim dt = Tabela(sql, args)
            ' The text column is renamed away from the name of the object property
            ' Posicao_Logistica, which is built from it below.
            dt.Columns("Posicao_Logistica").ColumnName = "Posicao"
            Dim lst As New List(Of Classes.Logistica.clsCaixa)
            For Each linha As DataRow In dt.Rows
                Dim umaCaixa = Mapear(Of Classes.Logistica.clsCaixa)(linha)
                ' For a null position, the property is left as Mapear set it. Otherwise the box
                ' gets a position object holding only the code, without Descricao.
                If Not IsDBNull(linha("Posicao")) Then umaCaixa.Posicao_Logistica = New Classes.Logistica.clsPosicao_Logistica With {.Posicao_Logistica = CStr(linha("Posicao"))}
                lst.Add(umaCaixa)
            Next
            Return lst
        End Function

        Public Sub Inserir(Lista As List(Of Classes.Logistica.clsCaixa))
            ' Each box goes through the single-box Inserir, so each gets a key if it has none, and
            ' the whole batch runs inside one EmTransacao call.
            EmTransacao(Sub() Lista.ForEach(Sub(x) Inserir(x)))
        End Sub

        Public Sub Inserir(umCaixa As Classes.Logistica.clsCaixa)
            ' The new key is written back to the caller's object, so after the call the object
            ' holds the key the row was stored with.
            If umCaixa.Caixa = Guid.Empty Then umCaixa.Caixa = Guid.NewGuid()
            ' Posicao_Logistica must be set, because its code is read for @Posicao. The other
            ' values come from the box's own properties, and Data is the insert time.
            Executar("INSERT INTO Caixas (Caixa, Cliente, Localizador, PackingList, PedidoCliente, Barcode, Posicao_Logistica, Data) " &
                     "VALUES (@Caixa, @Cliente, @Localizador, @PackingList, @PedidoCliente, @Barcode, @Posicao, @Agora)",
                     "Posicao", umCaixa.Posicao_Logistica.Posicao_Logistica, "Agora", Now, umCaixa)
        End Sub

        Public Sub Eliminar(Caixa As Guid)
            Executar("DELETE FROM Caixas WHERE Caixa = @Caixa", "Caixa", Caixa)
        End Sub

        Public Sub Eliminar(Lista As List(Of Guid))
            Executar("DELETE FROM Caixas WHERE Caixa IN (@Lista)", "Lista", Lista)
        End Sub

        Public Sub Alterar(umCaixa As Classes.Logistica.clsCaixa)
            Executar("UPDATE Caixas SET Cliente = @Cliente, Localizador = @Localizador, PackingList = @PackingList, PedidoCliente = @PedidoCliente, " &
                     "Barcode = @Barcode, Posicao_Logistica = @Posicao WHERE Caixa = @Caixa", "Posicao", umCaixa.Posicao_Logistica.Posicao_Logistica, umCaixa)
        End Sub

        ''' <summary>
        ''' Either filter may be Nothing or empty to keep everything. Localizacao is compared with
        ''' the Localizador column. Boxes in stock and boxes already out are both returned, oldest
        ''' first.
        ''' </summary>
        Public Function Lista(Cliente As String, Localizacao As String) As List(Of Classes.Logistica.clsCaixa)
            Return Caixas("SELECT * FROM Caixas WHERE (IFNULL(@Cliente, '') = '' OR Cliente = @Cliente) " &
                          "AND (IFNULL(@Localizacao, '') = '' OR Localizador = @Localizacao) ORDER BY Data", "Cliente", Cliente, "Localizacao", Localizacao)
        End Function

        ''' <summary>The boxes stored per locator of each named packing list (names matched ignoring case).</summary>
        Public Function Lista(Cliente As String, PackingLists As List(Of String)) As List(Of Classes.Logistica.PackingListCaixas)
            ' Each result row is one packing list and locator with its box count. Rows of the same
            ' packing list are folded into one PackingListCaixas.
            Dim lst As New List(Of Classes.Logistica.PackingListCaixas)
            For Each linha As DataRow In Tabela("SELECT PackingList, Localizador, COUNT(*) AS NCaixas FROM Caixas WHERE Cliente = @Cliente " &
                                                "AND PackingList COLLATE NOCASE IN (@PackingLists) GROUP BY PackingList, Localizador",
                                                "Cliente", Cliente, "PackingLists", PackingLists).Rows
                ' The lookup compares names exactly, while the SQL matched them ignoring case, so
                ' entries carry the spelling stored in Caixas. Rows (PL1, L1, 3) and (PL1, L2, 2)
                ' give one PL1 entry with two locators.
                Dim umaLista = lst.Find(Function(x) x.PackingList = CStr(linha("PackingList")))
                If umaLista Is Nothing Then
                    umaLista = New Classes.Logistica.PackingListCaixas With {.PackingList = CStr(linha("PackingList"))}
                    lst.Add(umaLista)
                End If
                ' The locator entry is mapped from the grouped row, whose columns are Localizador
                ' and NCaixas.
                umaLista.Localizadores.Add(Mapear(Of Classes.Logistica.clsLocalizadorNCaixas)(linha))
            Next
            Return lst
        End Function

        Public Function getClienteLocalizadores(Cliente As String, Saidas As Boolean) As List(Of String)
            ' Filtros binds @Cliente and @Saidas, and ORDER BY 1 sorts by the single selected
            ' column.
            Return Textos("SELECT DISTINCT Localizador FROM Caixas WHERE " & Filtros & " ORDER BY 1", "Cliente", Cliente, "Saidas", Saidas)
        End Function

        Public Function getClientePedidos(Cliente As String, Saidas As Boolean) As List(Of String)
            ' Unlike the locator and packing-list lists, this one leaves out boxes without a
            ' client order.
            Return Textos("SELECT DISTINCT PedidoCliente FROM Caixas WHERE PedidoCliente IS NOT NULL AND " & Filtros & " ORDER BY 1", "Cliente", Cliente, "Saidas", Saidas)
        End Function

        Public Function getClientePackingLists(Cliente As String, Saidas As Boolean) As List(Of String)
            Return Textos("SELECT DISTINCT PackingList FROM Caixas WHERE " & Filtros & " ORDER BY 1", "Cliente", Cliente, "Saidas", Saidas)
        End Function

        Public Function getClientePackingListEntradaCaixas(Cliente As String) As List(Of String)
            ' Reads PackingLists rather than Caixas, so goods-in packing lists with no boxes yet
            ' are listed too, oldest first.
            Return Textos("SELECT PackingList FROM PackingLists WHERE Cliente = @Cliente AND Entrada = 1 ORDER BY Data, PackingList", "Cliente", Cliente)
        End Function

        ''' <summary>Box counts per client, locator, order and packing list; empty texts and Nothing filter nothing, Pesquisa matches part of the locator, order or packing list.</summary>
        Public Function getClientesLocalizadorCaixas(Cliente As String, Localizacao As String, PedidoCliente As String, PackingList As String, Saidas As Boolean, DataInicio As Date?, DataFim As Date?, Pesquisa As String) As List(Of Classes.Logistica.clsClienteLocalizadores)
            ' The date bounds compare calendar days only, and a Nothing date drops that bound:
            ' DataFim of 5 March at 10:00 still keeps a box stored on 5 March at 23:00. LIKE
            ' ignores case for ASCII letters, so Pesquisa "ab" matches the locator "XABY".
            Return ListaDe(Of Classes.Logistica.clsClienteLocalizadores)(
                "SELECT Cliente, Localizador, PedidoCliente, PackingList, COUNT(*) AS NCaixas FROM Caixas WHERE " & Filtros &
                " AND (IFNULL(@Localizacao, '') = '' OR Localizador = @Localizacao) AND (IFNULL(@PedidoCliente, '') = '' OR PedidoCliente = @PedidoCliente)" &
                " AND (IFNULL(@PackingList, '') = '' OR PackingList = @PackingList) AND (@DataInicio IS NULL OR date(Data) >= date(@DataInicio))" &
                " AND (@DataFim IS NULL OR date(Data) <= date(@DataFim)) AND (IFNULL(@Pesquisa, '') = '' OR Localizador LIKE '%' || @Pesquisa || '%'" &
                " OR PedidoCliente LIKE '%' || @Pesquisa || '%' OR PackingList LIKE '%' || @Pesquisa || '%')" &
                " GROUP BY Cliente, Localizador, PedidoCliente, PackingList ORDER BY Cliente, Localizador",
                "Cliente", Cliente, "Localizacao", Localizacao, "PedidoCliente", PedidoCliente, "PackingList", PackingList, "Saidas", Saidas,
                "DataInicio", DataInicio, "DataFim", DataFim, "Pesquisa", Pesquisa)
        End Function

        Public Function Ficha(Caixa As Guid) As Classes.Logistica.clsCaixa
            ' Maps the row through Caixas, and gives Nothing when no box has this key.
            Return Caixas("SELECT * FROM Caixas WHERE Caixa = @Caixa", "Caixa", Caixa).FirstOrDefault()
        End Function

        Public Function getPackingListaEntradaCaixas(PackingList As String) As DataTable
            ' With the inner join, a line whose packing list has no PackingLists row is not
            ' returned. Rows follow the goods-in line order.
            Return Tabela("SELECT p.PackingList, p.Cliente, e.Localizador, e.PedidoCliente, e.NCaixas FROM EntradasCaixa e " &
                          "JOIN PackingLists p ON p.PackingList = e.PackingList WHERE e.PackingList = @PackingList ORDER BY e.Linha", "PackingList", PackingList)
        End Function

        Public Sub RegistarPosicaoLogistica(Barcode As String, PosicaoLogistica As String)
            ' Moves every box row with this barcode, in stock or not, to the given position. An
            ' unknown barcode changes no row.
            Executar("UPDATE Caixas SET Posicao_Logistica = @PosicaoLogistica WHERE Barcode = @Barcode", "Barcode", Barcode, "PosicaoLogistica", PosicaoLogistica)
        End Sub

        Public Sub PicarCaixa(Barcode As String)
            ' Stamps the scan time on every box with this barcode; a later scan overwrites the
            ' earlier time.
            Executar("UPDATE Caixas SET DataPicagem = @Agora WHERE Barcode = @Barcode", "Barcode", Barcode, "Agora", Now)
        End Sub

        ''' <summary>
        ''' Stores a scanned box in a packing list: the client is the packing list's, the barcode is the
        ''' box's locator, and the client order comes from the client's barcode mapping.
        ''' </summary>
        Public Sub InserirCaixaBarcode(PackingList As String, PosicaoLogistica As String, Barcode As String)
            ' The INSERT takes its row from the PackingLists lookup, so it stores one box when the
            ' packing list exists and none otherwise. That is why a result of 0 is read as an
            ' unknown packing list. The client order stays null when the client has no mapping for
            ' this barcode.
            If Executar("INSERT INTO Caixas (Caixa, Cliente, Localizador, PackingList, PedidoCliente, Barcode, Posicao_Logistica, Data) " &
                        "SELECT @Caixa, p.Cliente, @Barcode, p.PackingList, (SELECT b.PedidoCliente FROM BarCodesPedidoCliente b " &
                        "WHERE b.Cliente = p.Cliente AND b.Barcode = @Barcode), @Barcode, @PosicaoLogistica, @Agora FROM PackingLists p WHERE p.PackingList = @PackingList",
                        "Caixa", Guid.NewGuid(), "Barcode", Barcode, "PosicaoLogistica", PosicaoLogistica, "Agora", Now, "PackingList", PackingList) = 0 Then
                Throw New Exception("A packing list " & PackingList & " não existe.")
            End If
        End Sub

        Public Function PedidoClienteCaixas(Cliente As String, PedidoCliente As String) As List(Of Classes.Logistica.clsLocalizadorNCaixas)
            ' Only boxes still in stock count. There is one row per locator, in locator order, and
            ' the result is empty when the order has no such boxes.
            Return ListaDe(Of Classes.Logistica.clsLocalizadorNCaixas)("SELECT Localizador, COUNT(*) AS NCaixas FROM Caixas WHERE Cliente = @Cliente " &
                "AND PedidoCliente = @PedidoCliente AND DataSaida IS NULL GROUP BY Localizador ORDER BY Localizador", "Cliente", Cliente, "PedidoCliente", PedidoCliente)
        End Function

        Public Sub FinalizarPackingList(PackingList As String, Barcode As String)
            ' Upsert keyed on PackingList. A new row is created already closed and takes its
            ' client from any one box of that packing list, or null if it has none. An existing
            ' row is only closed and stamped, keeping its client, Data and Entrada. The barcode is
            ' stored as BarcodeFecho.
            Executar("INSERT INTO PackingLists (PackingList, Cliente, Data, Fechada, BarcodeFecho, DataFecho) " &
                     "VALUES (@PackingList, (SELECT Cliente FROM Caixas WHERE PackingList = @PackingList LIMIT 1), @Agora, 1, @Barcode, @Agora) " &
                     "ON CONFLICT (PackingList) DO UPDATE SET Fechada = 1, BarcodeFecho = @Barcode, DataFecho = @Agora",
                     "PackingList", PackingList, "Barcode", Barcode, "Agora", Now)
        End Sub

        ''' <summary>
        ''' Returns the client's closed packing lists not yet reported (DataEnvio null), each with
        ''' the barcodes of its boxes. setPackingListsSendData stamps them afterwards.
        ''' </summary>
        Public Function getPackingListNotSend(Cliente As String) As List(Of Classes.Logistica.PackingListBarcodes)
            Dim lst As New List(Of Classes.Logistica.PackingListBarcodes)
            ' The LEFT JOIN keeps a closed packing list with no boxes: it comes back once with a
            ' null barcode, and so with an empty Barcodes list.
            For Each linha As DataRow In Tabela("SELECT p.PackingList, c.Barcode FROM PackingLists p LEFT JOIN Caixas c ON c.PackingList = p.PackingList " &
                                                "WHERE p.Cliente = @Cliente AND p.Fechada = 1 AND p.DataEnvio IS NULL ORDER BY p.PackingList, c.Barcode", "Cliente", Cliente).Rows
                Dim umaLista = lst.Find(Function(x) x.PackingList = CStr(linha("PackingList")))
                If umaLista Is Nothing Then
                    umaLista = New Classes.Logistica.PackingListBarcodes With {.PackingList = CStr(linha("PackingList"))}
                    lst.Add(umaLista)
                End If
                If Not IsDBNull(linha("Barcode")) Then umaLista.Barcodes.Add(CStr(linha("Barcode")))
            Next
            Return lst
        End Function

        Public Sub setPackingListsSendData(Cliente As String, PackingLists As List(Of String))
            ' Restricted to the client, so names of other clients' packing lists in the list
            ' change nothing.
            Executar("UPDATE PackingLists SET DataEnvio = @Agora WHERE Cliente = @Cliente AND PackingList IN (@PackingLists)",
                     "Agora", Now, "Cliente", Cliente, "PackingLists", PackingLists)
        End Sub

        ''' <summary>Keeps the client's barcode → order mapping and applies it to the boxes already stored.</summary>
        Public Sub saveBarcodePedidoCliente(Cliente As String, BarCodesPedidosCliente As List(Of Classes.Logistica.BarCodePedidoCliente))
            ' Both statements run per mapping inside one EmTransacao call.
            EmTransacao(Sub()
                            For Each umBarcode In BarCodesPedidosCliente
                                ' INSERT OR REPLACE replaces an existing row that clashes on a
                                ' unique key, so saving a barcode again with a new order
                                ' overwrites the old one. @Barcode and @PedidoCliente come from
                                ' umBarcode.
                                Executar("INSERT OR REPLACE INTO BarCodesPedidoCliente (Cliente, Barcode, PedidoCliente) VALUES (@Cliente, @Barcode, @PedidoCliente)", "Cliente", Cliente, umBarcode)
                                ' Copies the order onto all of the client's boxes with this
                                ' barcode, including those already out.
                                Executar("UPDATE Caixas SET PedidoCliente = @PedidoCliente WHERE Cliente = @Cliente AND Barcode = @Barcode", "Cliente", Cliente, umBarcode)
                            Next
                        End Sub)
        End Sub

        ''' <summary>
        ''' Condicao is joined into the SQL as text, so callers pass fixed fragments using the c
        ''' alias and bind values through args. Only boxes in stock with a position count. The LEFT
        ''' JOIN keeps positions missing from Posicoes_Logisticas, with a null Descricao.
        ''' </summary>
        Private Shared Function Posicoes(Condicao As String, ParamArray args As Object()) As List(Of Classes.Logistica.clsPosicao_Logistica)
            Return ListaDe(Of Classes.Logistica.clsPosicao_Logistica)("SELECT DISTINCT c.Posicao_Logistica, p.Descricao FROM Caixas c " &
                "LEFT JOIN Posicoes_Logisticas p ON p.Posicao_Logistica = c.Posicao_Logistica WHERE c.DataSaida IS NULL " &
                "AND c.Posicao_Logistica IS NOT NULL AND " & Condicao & " ORDER BY c.Posicao_Logistica", args)
        End Function

        Public Function LocalizadorPosicoes(Cliente As String, Localizador As String) As List(Of Classes.Logistica.clsPosicao_Logistica)
            Return Posicoes("c.Cliente = @Cliente AND c.Localizador = @Localizador", "Cliente", Cliente, "Localizador", Localizador)
        End Function

        Public Function CaixaLocalizadorPosicoes(Barcode As String) As List(Of Classes.Logistica.clsPosicao_Logistica)
            ' Finds the client and locator of any box with this barcode, then lists the positions
            ' holding that locator's boxes in stock. An unknown barcode gives an empty list.
            Return Posicoes("(c.Cliente, c.Localizador) IN (SELECT Cliente, Localizador FROM Caixas WHERE Barcode = @Barcode)", "Barcode", Barcode)
        End Function

        ''' <summary>Stores the goods-in lines of an open packing list; with any error nothing is stored and the errors are returned.</summary>
        Public Function InserirEntradaCaixas(Entrada As Classes.Logistica.EntradaCaixas) As List(Of Classes.Logistica.EntradaCaixaErro)
            Dim erros As New List(Of Classes.Logistica.EntradaCaixaErro)
            ' Parameters come from Entrada's properties, here @PackingList. A closed or unknown
            ' packing list adds an error without a line number, and checking goes on, so every
            ' error is reported at once.
            If Escalar("SELECT COUNT(*) FROM PackingLists WHERE PackingList = @PackingList AND Fechada = 0", Entrada) = 0 Then
                erros.Add(New Classes.Logistica.EntradaCaixaErro With {.Erro = "A packing list " & Entrada.PackingList & " não existe ou está fechada."})
            End If
            ' Line numbers are one-based, so Caixas(0) is reported as Linha 1. One line can add
            ' two errors: one for an empty locator and one for NCaixas of 0 or less.
            For i = 0 To Entrada.Caixas.Count - 1
                Dim linha = Entrada.Caixas(i)
                If String.IsNullOrEmpty(linha.Localizador) Then erros.Add(New Classes.Logistica.EntradaCaixaErro With {.Linha = i + 1, .Erro = "Falta o localizador."})
                If linha.NCaixas <= 0 Then erros.Add(New Classes.Logistica.EntradaCaixaErro With {.Linha = i + 1, .Localizador = linha.Localizador, .Erro = "O número de caixas tem de ser superior a 0."})
            Next
            ' An empty Caixas list on an open packing list passes and inserts nothing. Each line
            ' takes PackingList and Operador from Entrada, Localizador, PedidoCliente and NCaixas
            ' from itself, and the time at which it is inserted.
            If erros.Count = 0 Then
                EmTransacao(Sub() Entrada.Caixas.ForEach(Sub(linha) Executar("INSERT INTO EntradasCaixa (PackingList, Localizador, PedidoCliente, NCaixas, Operador, Data) " &
                    "VALUES (@PackingList, @Localizador, @PedidoCliente, @NCaixas, @Operador, @Agora)", "PackingList", Entrada.PackingList, "Operador", Entrada.Operador, "Agora", Now, linha)))
            End If
            Return erros
        End Function

        Public Function CriarPackingListCaixas(Cliente As String) As String
            ' ProximoValor gives the next number of the PackingListCaixas sequence, padded to six
            ' digits: 42 gives PL000042, and a seven-digit number is written in full.
            Dim PackingList = "PL" & ProximoValor("PackingListCaixas").ToString("000000")
            ' Entrada = 1 marks a goods-in, so getClientePackingListEntradaCaixas and
            ' EntradasCaixa.getClientePackingListsEntradaCaixas list it.
            Executar("INSERT INTO PackingLists (PackingList, Cliente, Data, Entrada) VALUES (@PackingList, @Cliente, @Agora, 1)",
                     "PackingList", PackingList, "Cliente", Cliente, "Agora", Now)
            Return PackingList
        End Function

        ''' <summary>Per locator of a goods-in: the boxes announced (Documentadas) and those stored so far (Recebidas).</summary>
        Public Function getEntradaStockReportDados(PickingList As String) As DataTable
            ' Documentadas sums announced boxes per locator and client order, while Recebidas
            ' counts stored boxes per locator only. Locator L1 announced as 3 for order A and 2
            ' for order B, with 4 boxes stored, gives two rows, each with Recebidas 4.
            Return Tabela("SELECT e.PackingList, e.Localizador, e.PedidoCliente, SUM(e.NCaixas) AS Documentadas, (SELECT COUNT(*) FROM Caixas c " &
                          "WHERE c.PackingList = e.PackingList AND c.Localizador = e.Localizador) AS Recebidas FROM EntradasCaixa e " &
                          "WHERE e.PackingList = @PickingList GROUP BY e.PackingList, e.Localizador, e.PedidoCliente ORDER BY e.Localizador", "PickingList", PickingList)
        End Function

    End Class

End Namespace
