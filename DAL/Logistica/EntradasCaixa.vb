Namespace Logistica

    Public Class EntradasCaixa
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New EntradasCaixa

        Public Shared Function GetInstance() As EntradasCaixa
            Return Instancia
        End Function

        ''' <summary>
        ''' Lists goods-in packing lists only (Entrada = 1). NCaixas is the sum of the boxes
        ''' announced in their EntradasCaixa lines, and IFNULL makes it 0 for a packing list with no
        ''' lines yet.
        ''' </summary>
        Public Function getClientePackingListsEntradaCaixas(Cliente As String) As List(Of Classes.Logistica.PackingListCaixa)
            Return ListaDe(Of Classes.Logistica.PackingListCaixa)("SELECT p.PackingList, p.Cliente, p.Data, p.Fechada, (SELECT IFNULL(SUM(e.NCaixas), 0) FROM EntradasCaixa e " &
                "WHERE e.PackingList = p.PackingList) AS NCaixas FROM PackingLists p WHERE p.Cliente = @Cliente AND p.Entrada = 1 ORDER BY p.Data, p.PackingList", "Cliente", Cliente)
        End Function

        Public Function getClienteCaixasEntradaCaixas(PackingList As String) As List(Of Classes.Logistica.EntradaCaixa)
            Return ListaDe(Of Classes.Logistica.EntradaCaixa)("SELECT * FROM EntradasCaixa WHERE PackingList = @PackingList ORDER BY Linha", "PackingList", PackingList)
        End Function

        ''' <summary>
        ''' Clearing Fechada lets dalCaixas.InserirEntradaCaixas accept lines for this packing list
        ''' again. DataFecho is emptied, while BarcodeFecho is left as it was.
        ''' </summary>
        Public Sub AbrirPackingList(PackingList As String)
            Executar("UPDATE PackingLists SET Fechada = 0, DataFecho = NULL WHERE PackingList = @PackingList", "PackingList", PackingList)
        End Sub

    End Class

End Namespace
