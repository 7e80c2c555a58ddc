''' <summary>
''' Keeps the Series table of codes and descriptions through a single shared instance that uses
''' dalBase's helpers. Serie is the key for lookups, updates and deletes, and Lista sorts by it.
''' </summary>
Public Class dalSeries
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalSeries

    Public Shared Function GetInstance() As dalSeries
        Return Instancia
    End Function

    Public Sub Inserir(umSerie As clsSeries)
        Executar("INSERT INTO Series (Serie, Descricao) VALUES (@Serie, @Descricao)", umSerie)
    End Sub

    Public Sub Eliminar(Serie As String)
        Executar("DELETE FROM Series WHERE Serie = @Serie", "Serie", Serie)
    End Sub

    Public Sub Alterar(umSerie As clsSeries)
        ' Only Descricao can change; the Serie code stays as it is.
        Executar("UPDATE Series SET Descricao = @Descricao WHERE Serie = @Serie", umSerie)
    End Sub

    Public Function Lista() As List(Of clsSeries)
        Return ListaDe(Of clsSeries)("SELECT * FROM Series ORDER BY Serie")
    End Function

    Public Function Ficha(Serie As String) As clsSeries
        Return FichaDe(Of clsSeries)("SELECT * FROM Series WHERE Serie = @Serie", "Serie", Serie)
    End Function

End Class
