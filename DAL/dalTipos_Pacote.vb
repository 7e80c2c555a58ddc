''' <summary>
''' Reads and writes package types in Tipos_Pacote, keyed by Pacote, through the shared dalBase
''' helpers. One instance is shared through GetInstance.
''' </summary>
Public Class dalTipos_Pacote
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalTipos_Pacote

    Public Shared Function GetInstance() As dalTipos_Pacote
        Return Instancia
    End Function

    Public Sub Inserir(umTipo_Pacote As clsTipos_Pacote)
        Executar("INSERT INTO Tipos_Pacote (Pacote, Descricao) VALUES (@Pacote, @Descricao)", umTipo_Pacote)
    End Sub

    Public Sub Eliminar(Pacote As String)
        Executar("DELETE FROM Tipos_Pacote WHERE Pacote = @Pacote", "Pacote", Pacote)
    End Sub

    Public Sub Alterar(umTipo_Pacote As clsTipos_Pacote)
        ' Only Descricao changes, because Pacote picks the row. Renaming a package type therefore
        ' means Eliminar followed by Inserir.
        Executar("UPDATE Tipos_Pacote SET Descricao = @Descricao WHERE Pacote = @Pacote", umTipo_Pacote)
    End Sub

    Public Function Lista() As List(Of clsTipos_Pacote)
        Return ListaDe(Of clsTipos_Pacote)("SELECT * FROM Tipos_Pacote ORDER BY Pacote")
    End Function

    Public Function Ficha(Pacote As String) As clsTipos_Pacote
        Return FichaDe(Of clsTipos_Pacote)("SELECT * FROM Tipos_Pacote WHERE Pacote = @Pacote", "Pacote", Pacote)
    End Function

    ''' <summary>
    ''' Returns the same rows, in the same order, as Lista, but as a DataTable instead of typed
    ''' records.
    ''' </summary>
    Public Function Lista_2() As DataTable
        Return Tabela("SELECT * FROM Tipos_Pacote ORDER BY Pacote")
    End Function

End Class
