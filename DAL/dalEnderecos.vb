''' <summary>
''' Keeps each user's address book in the Enderecos table, where Cliente holds the username and
''' ID_Endereco a Guid key. Single addresses are read or deleted by ID, which is given as text and
''' parsed to a Guid. They can also be found by Cliente with Codigo, or by Cliente with the ID.
''' Inserir_Lista rebuilds a whole book inside one EmTransacao call: it deletes every address of the
''' user, then inserts the list.
''' </summary>
Public Class dalEnderecos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalEnderecos

    Public Shared Function GetInstance() As dalEnderecos
        Return Instancia
    End Function

    ''' <summary>Transacao is kept for the callers' signature: dalBase's EmTransacao gives the transaction.</summary>
    Public Sub Inserir(umEndereco As clsEnderecos, Transacao As Object)
        ' An address with an unset ID gets a new Guid here, written back into the caller's object.
        If umEndereco.ID_Endereco = Guid.Empty Then umEndereco.ID_Endereco = Guid.NewGuid()
        Executar("INSERT INTO Enderecos (ID_Endereco, Codigo, Cliente, Nome, Morada1, CodigoPostal, Cidade, Pais, USA_Estado, Telefone) " &
                 "VALUES (@ID_Endereco, @Codigo, @Cliente, @Nome, @Morada1, @CodigoPostal, @Cidade, @Pais, @USA_Estado, @Telefone)", umEndereco)
    End Sub

    ''' <summary>Replaces the user's address book with the list, filling each address's ID and Cliente.</summary>
    Public Sub Inserir_Lista(ByRef lista As List(Of clsEnderecos), Username As String)
        ' The ByRef parameter is copied to a local because Visual Basic lambdas cannot use ByRef
        ' parameters.
        Dim enderecos = lista
        EmTransacao(Sub()
                        ' The delete runs first, so afterwards the user holds exactly the listed
                        ' addresses, and an empty list leaves none.
                        Eliminar_Todos(Username, Nothing)
                        For Each e In enderecos
                            ' Each address is put under this user, whatever Cliente it carried
                            ' before.
                            e.Cliente = Username
                            Inserir(e, Nothing)
                        Next
                    End Sub)
    End Sub

    Public Sub Eliminar(ID_Endereco As String)
        ' Guid.Parse throws on text that is not a Guid before any SQL runs. This overload deletes
        ' the address whoever owns it.
        Executar("DELETE FROM Enderecos WHERE ID_Endereco = @ID", "ID", Guid.Parse(ID_Endereco))
    End Sub

    Public Sub Eliminar(ID_Endereco As String, Cliente As String)
        ' The added Cliente condition means only an address owned by that user is removed.
        Executar("DELETE FROM Enderecos WHERE ID_Endereco = @ID AND Cliente = @Cliente", "ID", Guid.Parse(ID_Endereco), "Cliente", Cliente)
    End Sub

    Public Sub Eliminar_Todos(Username As String, Transacao As Object)
        Executar("DELETE FROM Enderecos WHERE Cliente = @Username", "Username", Username)
    End Sub

    Public Sub Alterar(umEndereco As clsEnderecos)
        Executar("UPDATE Enderecos SET Codigo = @Codigo, Cliente = @Cliente, Nome = @Nome, Morada1 = @Morada1, CodigoPostal = @CodigoPostal, " &
                 "Cidade = @Cidade, Pais = @Pais, USA_Estado = @USA_Estado, Telefone = @Telefone WHERE ID_Endereco = @ID_Endereco", umEndereco)
    End Sub

    Public Function Lista(Cliente As String) As List(Of clsEnderecos)
        Return ListaDe(Of clsEnderecos)("SELECT * FROM Enderecos WHERE Cliente = @Cliente ORDER BY Codigo, Nome", "Cliente", Cliente)
    End Function

    Public Function Ficha(ID_Endereco As String) As clsEnderecos
        Return FichaDe(Of clsEnderecos)("SELECT * FROM Enderecos WHERE ID_Endereco = @ID", "ID", Guid.Parse(ID_Endereco))
    End Function

    Public Function Ficha(Cliente As String, Codigo As String) As clsEnderecos
        Return FichaDe(Of clsEnderecos)("SELECT * FROM Enderecos WHERE Cliente = @Cliente AND Codigo = @Codigo", "Cliente", Cliente, "Codigo", Codigo)
    End Function

    Public Function Ficha(Cliente As String, IDEndereco As Guid) As clsEnderecos
        Return FichaDe(Of clsEnderecos)("SELECT * FROM Enderecos WHERE Cliente = @Cliente AND ID_Endereco = @ID", "Cliente", Cliente, "ID", IDEndereco)
    End Function

    Public Function VerEnderecoID(Codigo As String, Utilizador As String) As String
        Return CStr(Escalar("SELECT ID_Endereco FROM Enderecos WHERE Codigo = @Codigo AND Cliente = @Utilizador", "Codigo", Codigo, "Utilizador", Utilizador))
    End Function

End Class
