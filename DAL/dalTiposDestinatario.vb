''' <summary>
''' Reads and writes the TiposDestinatario lookup table, keyed by a one-character TipoDestinatario
''' with a Descricao, through the single instance that GetInstance returns. Inserir, Alterar and
''' Ficha map rows to and from clsTiposDestinatario, and Alterar rewrites only the description,
''' leaving the key as it is. Lista returns every row ordered by the key, and Eliminar removes one
''' row by key.
''' </summary>
Public Class dalTiposDestinatario
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalTiposDestinatario

    Public Shared Function GetInstance() As dalTiposDestinatario
        Return Instancia
    End Function

    Public Sub Inserir(umTipoDestinatario As clsTiposDestinatario)
        Executar("INSERT INTO TiposDestinatario (TipoDestinatario, Descricao) VALUES (@TipoDestinatario, @Descricao)", umTipoDestinatario)
    End Sub

    Public Sub Eliminar(TipoDestinatario As Char)
        Executar("DELETE FROM TiposDestinatario WHERE TipoDestinatario = @TipoDestinatario", "TipoDestinatario", TipoDestinatario)
    End Sub

    Public Sub Alterar(umTipoDestinatario As clsTiposDestinatario)
        Executar("UPDATE TiposDestinatario SET Descricao = @Descricao WHERE TipoDestinatario = @TipoDestinatario", umTipoDestinatario)
    End Sub

    Public Function Lista() As List(Of clsTiposDestinatario)
        Return ListaDe(Of clsTiposDestinatario)("SELECT * FROM TiposDestinatario ORDER BY TipoDestinatario")
    End Function

    Public Function Ficha(TipoDestinatario As Char) As clsTiposDestinatario
        Return FichaDe(Of clsTiposDestinatario)("SELECT * FROM TiposDestinatario WHERE TipoDestinatario = @TipoDestinatario", "TipoDestinatario", TipoDestinatario)
    End Function

End Class
