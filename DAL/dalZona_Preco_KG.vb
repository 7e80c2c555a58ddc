''' <summary>
''' Keeps per-kilogram prices in Zona_Preco_KG, keyed by service, zone, client and package type.
''' Every keyed call stores or searches a missing client as ''.
''' </summary>
Public Class dalZona_Preco_KG
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZona_Preco_KG

    Public Shared Function GetInstance() As dalZona_Preco_KG
        Return Instancia
    End Function

    ''' <summary>
    ''' This WHERE clause is shared by Eliminar, Alterar and Ficha, so all three match on the same
    ''' four columns.
    ''' </summary>
    Private Const Chave = "Servico = @Servico AND Zona = @Zona AND Cliente = @Cliente AND Pacote = @Pacote"

    Public Sub Inserir(umZona_Preco_KG As clsZona_Preco_KG)
        ' IFNULL turns a null Cliente into '', because a stored null would never equal @Cliente in
        ' the shared key.
        Executar("INSERT INTO Zona_Preco_KG (Servico, Zona, Cliente, Pacote, Preco) VALUES (@Servico, @Zona, IFNULL(@Cliente, ''), @Pacote, @Preco)", umZona_Preco_KG)
    End Sub

    Public Sub Eliminar(Servico As String, Zona As String, Cliente As String, Pacote As String)
        Executar("DELETE FROM Zona_Preco_KG WHERE " & Chave, "Servico", Servico, "Zona", Zona, "Cliente", If(Cliente, ""), "Pacote", Pacote)
    End Sub

    Public Sub Alterar(umZona_Preco_KG As clsZona_Preco_KG)
        ' The explicit Cliente pair supplies '' for a null client, matching what Inserir stored.
        Executar("UPDATE Zona_Preco_KG SET Preco = @Preco WHERE " & Chave, "Cliente", If(umZona_Preco_KG.Cliente, ""), umZona_Preco_KG)
    End Sub

    Public Function Lista() As List(Of clsZona_Preco_KG)
        Return ListaDe(Of clsZona_Preco_KG)("SELECT * FROM Zona_Preco_KG ORDER BY Servico, Zona, Cliente, Pacote")
    End Function

    Public Function Ficha(Servico As String, Zona As String, Cliente As String, Pacote As String) As clsZona_Preco_KG
        Return FichaDe(Of clsZona_Preco_KG)("SELECT * FROM Zona_Preco_KG WHERE " & Chave, "Servico", Servico, "Zona", Zona, "Cliente", If(Cliente, ""), "Pacote", Pacote)
    End Function

End Class
