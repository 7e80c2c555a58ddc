''' <summary>
''' Stores waybill requests together with their sender and recipient addresses, and reads back the
''' requests that no waybill matches yet. Inserting a request saves both addresses through
''' dalMoradas.Gravar, links the request to the values it returns, and does all of this in one
''' EmTransacao call. Reading rebuilds each request from its row and loads its two addresses again
''' by their IDs. A request leaves both pending lists once Cartas_Porte has a row whose Serie is the
''' first three characters of CartaPorte and whose Carta_Porte is its last five characters as a
''' number.
''' </summary>
Public Class PedidosCartaPorte
    Inherits dalBase

    Private Shared ReadOnly Instancia As New PedidosCartaPorte

    Public Shared Function GetInstance() As PedidosCartaPorte
        Return Instancia
    End Function

    Public Sub Inserir(Lista As List(Of PedidoCartaPorte))
        ' Each request goes through the single-request Inserir below, which opens its own
        ' EmTransacao inside this outer one.
        EmTransacao(Sub() Lista.ForEach(AddressOf Inserir))
    End Sub

    ''' <summary>Stores the request, its two addresses as rows of Moradas.</summary>
    Public Sub Inserir(Pedido As PedidoCartaPorte)
        ' The ID is set on the caller's object before the insert, so afterwards the caller holds
        ' the key that was stored.
        If Pedido.ID = Guid.Empty Then Pedido.ID = Guid.NewGuid()
        EmTransacao(Sub()
                        Dim moradas = dalMoradas.GetInstance()
                        Executar("INSERT INTO PedidosCartaPorte (ID, CartaPorte, Cliente, Servico, Referencia, Observacoes, TipoPacote, DescricaoVolumes, COD, " &
                                 "PesoTotal, NCaixas, Altura, Comprimento, Largura, DAC, Seguro, Valor_Mercadoria, IDMoradaRemetente, IDMoradaDestinatario, Erro, Data) " &
                                 "VALUES (@ID, @CartaPorte, @Cliente, @Servico, @Referencia, @Observacoes, @TipoPacote, @DescricaoVolumes, @COD, @PesoTotal, @NCaixas, " &
                                 "@Altura, @Comprimento, @Largura, @DAC, @Seguro, @Valor_Mercadoria, @IDMoradaRemetente, @IDMoradaDestinatario, @Erro, @Agora)",
                                 "IDMoradaRemetente", moradas.Gravar(Pedido.MoradaRemetente), "IDMoradaDestinatario", moradas.Gravar(Pedido.MoradaDestinatario), "Agora", Now, Pedido)
                    End Sub)
    End Sub

    Private Shared Function Ler(Filtro As String) As List(Of PedidoCartaPorte)
        Dim lst As New List(Of PedidoCartaPorte)
        ' Example: CartaPorte 'ABC00123' matches Serie 'ABC' and Carta_Porte 123. Filtro is
        ' appended after AND as raw SQL, so callers must pass a complete condition.
        For Each linha As DataRow In Tabela("SELECT * FROM PedidosCartaPorte p WHERE NOT EXISTS (SELECT 1 FROM Cartas_Porte c " &
            "WHERE c.Serie = substr(p.CartaPorte, 1, 3) AND c.Carta_Porte = CAST(substr(p.CartaPorte, -5) AS INTEGER)) AND " & Filtro & " ORDER BY Data").Rows
            Dim umPedido = Mapear(Of PedidoCartaPorte)(linha)
            umPedido.MoradaRemetente = dalMoradas.GetInstance().Ler(linha("IDMoradaRemetente"))
            umPedido.MoradaDestinatario = dalMoradas.GetInstance().Ler(linha("IDMoradaDestinatario"))
            lst.Add(umPedido)
        Next
        Return lst
    End Function

    ''' <summary>Requests with no waybill yet and no error recorded.</summary>
    Public Function ListaPendentes() As List(Of PedidoCartaPorte)
        ' IFNULL makes a NULL Erro count the same as an empty one, so such requests appear here
        ' and never in ListaPendentesEmErro.
        Return Ler("IFNULL(Erro, '') = ''")
    End Function

    ''' <summary>Requests with no waybill yet whose last conversion recorded an error.</summary>
    Public Function ListaPendentesEmErro() As List(Of PedidoCartaPorte)
        Return Ler("IFNULL(Erro, '') <> ''")
    End Function

    ''' <summary>Records each request's Erro (an empty one clears it).</summary>
    Public Sub RegistarErros(Erros As List(Of PedidoCartaPorte))
        EmTransacao(Sub()
                        For Each p In Erros
                            Executar("UPDATE PedidosCartaPorte SET Erro = @Erro WHERE ID = @ID", p)
                        Next
                    End Sub)
    End Sub

End Class
