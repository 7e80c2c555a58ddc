''' <summary>
''' Reads and writes branches in Filiais, whose two addresses, Morada and Centro, are kept through
''' dalMoradas. On a write, both addresses are stored first, and the values returned go into
''' IDMorada and IDCentro. On a read, both addresses are rebuilt from those columns. Callers reach
''' it through the shared instance from GetInstance.
''' </summary>
Public Class Filiais
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Filiais

    Public Shared Function GetInstance() As Filiais
        Return Instancia
    End Function

    Private Shared Sub Gravar(registo As Filial, sql As String)
        EmTransacao(Sub()
                        Dim moradas = dalMoradas.GetInstance()
                        Executar(sql, "IDMorada", moradas.Gravar(registo.Morada), "IDCentro", moradas.Gravar(registo.Centro), registo)
                    End Sub)
    End Sub

    Public Sub Inserir(registo As Filial)
        Gravar(registo, "INSERT INTO Filiais (Filial, Nome, IDMorada, IDCentro) VALUES (@Filial, @Nome, @IDMorada, @IDCentro)")
    End Sub

    Public Sub Eliminar(Filial As String)
        Executar("DELETE FROM Filiais WHERE Filial = @Filial", "Filial", Filial)
    End Sub

    Public Sub Alterar(registo As Filial)
        Gravar(registo, "UPDATE Filiais SET Nome = @Nome, IDMorada = @IDMorada, IDCentro = @IDCentro WHERE Filial = @Filial")
    End Sub

    Public Function Ficha(Filial As String) As Filial
        Return Ler("SELECT * FROM Filiais WHERE Filial = @Filial", "Filial", Filial).FirstOrDefault()
    End Function

    Public Function Lista() As List(Of Filial)
        Return Ler("SELECT * FROM Filiais ORDER BY Filial")
    End Function

    ''' <summary>
    ''' Each branch costs two further reads through dalMoradas, one per address column. Ficha takes
    ''' the first match, or Nothing when the code is unknown.
    ''' </summary>
    Private Shared Function Ler(sql As String, ParamArray args As Object()) As List(Of Filial)
        Dim lst As New List(Of Filial)
        For Each linha As DataRow In Tabela(sql, args).Rows
            Dim umaFilial = Mapear(Of Filial)(linha)
            umaFilial.Morada = dalMoradas.GetInstance().Ler(linha("IDMorada"))
            umaFilial.Centro = dalMoradas.GetInstance().Ler(linha("IDCentro"))
            lst.Add(umaFilial)
        Next
        Return lst
    End Function

End Class
