''' <summary>
''' Inserts, deletes and updates Cargos rows by their Cargo key, lists them in key order and reads
''' one by key. All of this goes through dalBase helpers on one shared instance.
''' </summary>
Public Class dalCargos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCargos

    Public Shared Function GetInstance() As dalCargos
        Return Instancia
    End Function

    Public Sub Inserir(umCargo As clsCargos)
        Executar("INSERT INTO Cargos (Cargo, Descricao) VALUES (@Cargo, @Descricao)", umCargo)
    End Sub

    Public Sub Eliminar(Cargo As String)
        Executar("DELETE FROM Cargos WHERE Cargo = @Cargo", "Cargo", Cargo)
    End Sub

    Public Sub Alterar(umCargo As clsCargos)
        ' Cargo is only matched and never changed; Descricao is the one column rewritten.
        Executar("UPDATE Cargos SET Descricao = @Descricao WHERE Cargo = @Cargo", umCargo)
    End Sub

    Public Function Lista() As List(Of clsCargos)
        Return ListaDe(Of clsCargos)("SELECT * FROM Cargos ORDER BY Cargo")
    End Function

    Public Function Ficha(Cargo As String) As clsCargos
        Return FichaDe(Of clsCargos)("SELECT * FROM Cargos WHERE Cargo = @Cargo", "Cargo", Cargo)
    End Function

End Class
