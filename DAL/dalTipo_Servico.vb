''' <summary>
''' Reads and writes the Tipo_Servico lookup table, keyed by a one-character Tipo with a Descricao,
''' through the single instance from GetInstance. Alterar changes only the description and never the
''' key. Lista and Lista_2 return the same rows ordered by Tipo, as clsTipo_Servico objects or as a
''' DataTable.
''' </summary>
Public Class dalTipo_Servico
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalTipo_Servico

    Public Shared Function GetInstance() As dalTipo_Servico
        Return Instancia
    End Function

    Public Sub Inserir(umTipo_Servico As clsTipo_Servico)
        Executar("INSERT INTO Tipo_Servico (Tipo, Descricao) VALUES (@Tipo, @Descricao)", umTipo_Servico)
    End Sub

    Public Sub Eliminar(Tipo As Char)
        Executar("DELETE FROM Tipo_Servico WHERE Tipo = @Tipo", "Tipo", Tipo)
    End Sub

    Public Sub Alterar(umTipo_Servico As clsTipo_Servico)
        Executar("UPDATE Tipo_Servico SET Descricao = @Descricao WHERE Tipo = @Tipo", umTipo_Servico)
    End Sub

    Public Function Lista() As List(Of clsTipo_Servico)
        Return ListaDe(Of clsTipo_Servico)("SELECT * FROM Tipo_Servico ORDER BY Tipo")
    End Function

    Public Function Ficha(Tipo As Char) As clsTipo_Servico
        Return FichaDe(Of clsTipo_Servico)("SELECT * FROM Tipo_Servico WHERE Tipo = @Tipo", "Tipo", Tipo)
    End Function

    Public Function Lista_2() As DataTable
        Return Tabela("SELECT * FROM Tipo_Servico ORDER BY Tipo")
    End Function

End Class
