''' <summary>
''' Stores and reads routes keyed by their Rota code through the dalBase helpers, with one shared
''' instance from GetInstance. Gravar inserts a route or overwrites the description, type and branch
''' of an existing code. The three Lista overloads run the same query ordered by Rota, narrowed by
''' nothing, by type, or by type and branch.
''' </summary>
Public Class Rotas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Rotas

    Public Shared Function GetInstance() As Rotas
        Return Instancia
    End Function

    Public Sub Gravar(umaEntidade As Rota)
        Executar("INSERT INTO Rotas (Rota, Descricao, Tipo, Filial) VALUES (@Rota, @Descricao, @Tipo, @Filial) " &
                 "ON CONFLICT(Rota) DO UPDATE SET Descricao = @Descricao, Tipo = @Tipo, Filial = @Filial", umaEntidade)
    End Sub

    Public Sub Eliminar(Rota As String)
        Executar("DELETE FROM Rotas WHERE Rota = @Rota", "Rota", Rota)
    End Sub

    Public Function Ficha(Rota As String) As Rota
        Return FichaDe(Of Rota)("SELECT * FROM Rotas WHERE Rota = @Rota", "Rota", Rota)
    End Function

    Public Function Lista() As List(Of Rota)
        Return ListaDe(Of Rota)("SELECT * FROM Rotas ORDER BY Rota")
    End Function

    Public Function Lista(Tipo As RotaTipos) As List(Of Rota)
        ' Tipo is bound as its integer value, since ParaBase stores enums as numbers.
        Return ListaDe(Of Rota)("SELECT * FROM Rotas WHERE Tipo = @Tipo ORDER BY Rota", "Tipo", Tipo)
    End Function

    Public Function Lista(Tipo As RotaTipos, Filial As String) As List(Of Rota)
        Return ListaDe(Of Rota)("SELECT * FROM Rotas WHERE Tipo = @Tipo AND Filial = @Filial ORDER BY Rota", "Tipo", Tipo, "Filial", Filial)
    End Function

End Class
