''' <summary>
''' Stores standalone addresses in Moradas, keyed by a Guid in the Morada column, and lets other
''' data classes save or load the address a record points to. Gravar chooses between insert and
''' update by whether a row with that ID exists. Ler turns a raw column value into the address.
''' </summary>
Public Class dalMoradas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalMoradas

    Public Shared Function GetInstance() As dalMoradas
        Return Instancia
    End Function

    Public Sub Inserir(umMorada As clsMorada)
        ' An address with no ID gets a new Guid, written back to the object so Gravar can return
        ' it.
        If Not umMorada.Morada.HasValue Then umMorada.Morada = Guid.NewGuid()
        Executar("INSERT INTO Moradas (Morada, Nome, Contacto, Telefone, Morada1, Morada2, CodigoPostal, Cidade, Pais, Estado, Email) " &
                 "VALUES (@Morada, @Nome, @Contacto, @Telefone, @Morada1, @Morada2, @CodigoPostal, @Cidade, @Pais, @Estado, @Email)", umMorada)
    End Sub

    Public Sub Eliminar(Morada As Guid)
        Executar("DELETE FROM Moradas WHERE Morada = @Morada", "Morada", Morada)
    End Sub

    Public Sub Alterar(umMorada As clsMorada)
        Executar("UPDATE Moradas SET Nome = @Nome, Contacto = @Contacto, Telefone = @Telefone, Morada1 = @Morada1, Morada2 = @Morada2, " &
                 "CodigoPostal = @CodigoPostal, Cidade = @Cidade, Pais = @Pais, Estado = @Estado, Email = @Email WHERE Morada = @Morada", umMorada)
    End Sub

    Public Function Lista() As List(Of clsMorada)
        Return ListaDe(Of clsMorada)("SELECT * FROM Moradas ORDER BY Nome")
    End Function

    Public Function Ficha(Morada As Guid) As clsMorada
        Return FichaDe(Of clsMorada)("SELECT * FROM Moradas WHERE Morada = @Morada", "Morada", Morada)
    End Function

    Public Function TiposMorada() As List(Of TipoMorada)
        Return ListaDe(Of TipoMorada)("SELECT * FROM TiposMorada ORDER BY Tipo")
    End Function

    ''' <summary>Stores an address held by another record (insert, or update when it has an ID) and returns its ID, or Nothing.</summary>
    Friend Function Gravar(umMorada As clsMorada) As Guid?
        If umMorada Is Nothing Then Return Nothing
        ' An ID that is set but has no row yet is inserted under that same ID, because an UPDATE
        ' would match no row.
        If Not umMorada.Morada.HasValue OrElse Ficha(umMorada.Morada.Value) Is Nothing Then Inserir(umMorada) Else Alterar(umMorada)
        Return umMorada.Morada
    End Function

    ''' <summary>The address a record refers to by ID, or Nothing.</summary>
    Friend Function Ler(ID As Object) As clsMorada
        ' A database NULL arrives as DBNull rather than Nothing, so both are treated as no
        ' address.
        If ID Is Nothing OrElse TypeOf ID Is DBNull Then Return Nothing
        Return Ficha(CType(ID, Guid))
    End Function

End Class
