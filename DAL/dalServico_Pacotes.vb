''' <summary>
''' Records which package types each service accepts in Servico_Pacotes, keyed by Servico and
''' Pacotes, through a shared instance. ListaCompleta joins the Tipos_Pacote catalogue so that every
''' type appears with its flag for the service.
''' </summary>
Public Class dalServico_Pacotes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalServico_Pacotes

    Public Shared Function GetInstance() As dalServico_Pacotes
        Return Instancia
    End Function

    Public Sub Inserir(umServico_Pacote As clsServico_Pacotes)
        Executar("INSERT INTO Servico_Pacotes (Servico, Pacotes, Ativo) VALUES (@Servico, @Pacotes, @Ativo)", umServico_Pacote)
    End Sub

    Public Sub Eliminar(Servico As String, Pacotes As String)
        Executar("DELETE FROM Servico_Pacotes WHERE Servico = @Servico AND Pacotes = @Pacotes", "Servico", Servico, "Pacotes", Pacotes)
    End Sub

    Public Sub Alterar(umServico_Pacote As clsServico_Pacotes)
        Executar("UPDATE Servico_Pacotes SET Ativo = @Ativo WHERE Servico = @Servico AND Pacotes = @Pacotes", umServico_Pacote)
    End Sub

    Public Function Lista() As List(Of clsServico_Pacotes)
        Return ListaDe(Of clsServico_Pacotes)("SELECT * FROM Servico_Pacotes ORDER BY Servico, Pacotes")
    End Function

    Public Function Ficha(Servico As String, Pacotes As String) As clsServico_Pacotes
        Return FichaDe(Of clsServico_Pacotes)("SELECT * FROM Servico_Pacotes WHERE Servico = @Servico AND Pacotes = @Pacotes", "Servico", Servico, "Pacotes", Pacotes)
    End Function

    ''' <summary>Every package type, Ativo where the service allows it.</summary>
    Public Function ListaCompleta(Servico As String) As List(Of clsServico_Pacotes)
        ' The LEFT JOIN keeps types that have no row for the service, and their Ativo comes back
        ' NULL. Pacote is renamed Pacotes to fill the class.
        Dim lista = ListaDe(Of clsServico_Pacotes)("SELECT t.Pacote AS Pacotes, sp.Ativo FROM Tipos_Pacote t " &
            "LEFT JOIN Servico_Pacotes sp ON sp.Servico = @Servico AND sp.Pacotes = t.Pacote ORDER BY t.Pacote", "Servico", Servico)
        ' Servico is not selected, so it is set here and every item carries the service it was
        ' listed for.
        lista.ForEach(Sub(s) s.Servico = Servico)
        Return lista
    End Function

End Class
