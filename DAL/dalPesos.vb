''' <summary>
''' Keeps the Pesos table of descriptions per service, package and weight through a shared instance.
''' The triple Servico, Pacote and Peso is the key, and the listing sorts by that same triple.
''' </summary>
Public Class dalPesos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalPesos

    Public Shared Function GetInstance() As dalPesos
        Return Instancia
    End Function

    Public Sub Inserir(umPeso As clsPesos)
        Executar("INSERT INTO Pesos (Servico, Pacote, Peso, Descricao) VALUES (@Servico, @Pacote, @Peso, @Descricao)", umPeso)
    End Sub

    Public Sub Eliminar(Servico As String, Pacote As String, Peso As Decimal)
        ' Peso is a Decimal and part of the key, so it must equal the stored value exactly for the
        ' row to be deleted or found.
        Executar("DELETE FROM Pesos WHERE Servico = @Servico AND Pacote = @Pacote AND Peso = @Peso", "Servico", Servico, "Pacote", Pacote, "Peso", Peso)
    End Sub

    Public Sub Alterar(umPeso As clsPesos)
        Executar("UPDATE Pesos SET Descricao = @Descricao WHERE Servico = @Servico AND Pacote = @Pacote AND Peso = @Peso", umPeso)
    End Sub

    Public Function Lista() As List(Of clsPesos)
        Return ListaDe(Of clsPesos)("SELECT * FROM Pesos ORDER BY Servico, Pacote, Peso")
    End Function

    Public Function Ficha(Servico As String, Pacote As String, Peso As Decimal) As clsPesos
        Return FichaDe(Of clsPesos)("SELECT * FROM Pesos WHERE Servico = @Servico AND Pacote = @Pacote AND Peso = @Peso", "Servico", Servico, "Pacote", Pacote, "Peso", Peso)
    End Function

End Class
