''' <summary>
''' Keeps Mencad rows, one description per pair of country and postal code, through a shared
''' instance built on dalBase's helpers. The pair is the key for every lookup, update and delete,
''' and Lista sorts by country, then code.
''' </summary>
Public Class dalMencad
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalMencad

    Public Shared Function GetInstance() As dalMencad
        Return Instancia
    End Function

    Public Sub Inserir(umMencad As clsMencad)
        Executar("INSERT INTO Mencad (Pais, Codigo_Postal, Descricao) VALUES (@Pais, @Codigo_Postal, @Descricao)", umMencad)
    End Sub

    Public Sub Eliminar(Pais As String, Codigo_Postal As String)
        Executar("DELETE FROM Mencad WHERE Pais = @Pais AND Codigo_Postal = @Codigo_Postal", "Pais", Pais, "Codigo_Postal", Codigo_Postal)
    End Sub

    Public Sub Alterar(umMencad As clsMencad)
        ' Only Descricao changes; the Pais and Codigo_Postal key stays as it is.
        Executar("UPDATE Mencad SET Descricao = @Descricao WHERE Pais = @Pais AND Codigo_Postal = @Codigo_Postal", umMencad)
    End Sub

    Public Function Lista() As List(Of clsMencad)
        Return ListaDe(Of clsMencad)("SELECT * FROM Mencad ORDER BY Pais, Codigo_Postal")
    End Function

    Public Function Ficha(Pais As String, Codigo_Postal As String) As clsMencad
        Return FichaDe(Of clsMencad)("SELECT * FROM Mencad WHERE Pais = @Pais AND Codigo_Postal = @Codigo_Postal", "Pais", Pais, "Codigo_Postal", Codigo_Postal)
    End Function

End Class
