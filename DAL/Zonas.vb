Public Class Zonas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Zonas

    Public Shared Function GetInstance() As Zonas
        Return Instancia
    End Function

    Public Sub Inserir(registo As Zona)
        Executar("INSERT INTO Zonas (Zona, Descricao) VALUES (@Zona, @Descricao)", registo)
    End Sub

    Public Sub Eliminar(Zona As String)
        Executar("DELETE FROM Zonas WHERE Zona = @Zona", "Zona", Zona)
    End Sub

    Public Sub Alterar(registo As Zona)
        ' Only Descricao is updated, and the row is matched by Zona, so changing a zone's code
        ' takes an Eliminar and then an Inserir.
        Executar("UPDATE Zonas SET Descricao = @Descricao WHERE Zona = @Zona", registo)
    End Sub

    Public Function Lista() As List(Of Zona)
        Return ListaDe(Of Zona)("SELECT Zona, Descricao FROM Zonas ORDER BY Zona")
    End Function

End Class
