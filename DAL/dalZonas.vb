''' <summary>
''' Maintains the Zonas table of zone codes, descriptions and zone types, and lists TiposZona,
''' through dalBase and one shared instance.
''' </summary>
Public Class dalZonas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZonas

    Public Shared Function GetInstance() As dalZonas
        Return Instancia
    End Function

    Public Sub Inserir(umZona As clsZonas)
        Executar("INSERT INTO Zonas (Zona, Descricao, TipoZona) VALUES (@Zona, @Descricao, @TipoZona)", umZona)
    End Sub

    Public Sub Eliminar(Zona As String)
        ' Removes only the Zonas row; other tables that name the zone are not touched here.
        Executar("DELETE FROM Zonas WHERE Zona = @Zona", "Zona", Zona)
    End Sub

    Public Sub Alterar(umZona As clsZonas)
        Executar("UPDATE Zonas SET Descricao = @Descricao, TipoZona = @TipoZona WHERE Zona = @Zona", umZona)
    End Sub

    Public Function Lista() As List(Of clsZonas)
        Return ListaDe(Of clsZonas)("SELECT * FROM Zonas ORDER BY Zona")
    End Function

    Public Function Ficha(Zona As String) As clsZonas
        Return FichaDe(Of clsZonas)("SELECT * FROM Zonas WHERE Zona = @Zona", "Zona", Zona)
    End Function

    Public Function Pesquisa(Zona As String) As clsSimples
        ' Returns the zone as a code/description pair, with Zona aliased to Codigo.
        Return FichaDe(Of clsSimples)("SELECT Zona AS Codigo, Descricao FROM Zonas WHERE Zona = @Zona", "Zona", Zona)
    End Function

    Public Function getTiposZona() As List(Of TipoZona)
        Return ListaDe(Of TipoZona)("SELECT * FROM TiposZona ORDER BY TipoZona")
    End Function

End Class
