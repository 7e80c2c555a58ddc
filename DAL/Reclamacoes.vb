''' <summary>
''' Complaints (Reclamacoes; a new one gets its key and number here), their types and attachments
''' (ReclamacoesAnexos, the row of a file copied by the BLL).
''' </summary>
Public Class Reclamacoes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Reclamacoes

    Public Shared Function GetInstance() As Reclamacoes
        Return Instancia
    End Function

    Public Function getTiposReclamacao() As List(Of TipoReclamacao)
        Return ListaDe(Of TipoReclamacao)("SELECT * FROM TiposReclamacao ORDER BY Tipo")
    End Function

    Public Function getTipoReclamacao(Tipo As Short) As TipoReclamacao
        Return FichaDe(Of TipoReclamacao)("SELECT * FROM TiposReclamacao WHERE Tipo = @Tipo", "Tipo", Tipo)
    End Function

    Public Sub Gravar(umaReclamacao As Reclamacao)
        ' Works as an upsert by ID. With no row for the ID, Inserir gives the complaint a new
        ' number and date; otherwise Alterar updates it. An empty ID normally finds no row, and
        ' Inserir then assigns a fresh Guid.
        If CInt(Escalar("SELECT COUNT(*) FROM Reclamacoes WHERE ID = @ID", umaReclamacao)) = 0 Then
            Inserir(umaReclamacao)
        Else
            Alterar(umaReclamacao)
        End If
    End Sub

    Public Sub Fechar(umaReclamacao As Reclamacao)
        ' Records who closed the complaint, when and why. Reabrir later clears only Fechada and
        ' DataFecho, so ObservacoesFecho and OperadorFecho keep their values.
        Executar("UPDATE Reclamacoes SET Fechada = 1, DataFecho = @Agora, ObservacoesFecho = @ObservacoesFecho, OperadorFecho = @OperadorFecho WHERE ID = @ID",
                 "Agora", Now, umaReclamacao)
    End Sub

    Public Sub Inserir(umaReclamacao As Reclamacao)
        If umaReclamacao.ID = Guid.Empty Then umaReclamacao.ID = Guid.NewGuid()
        ' Numero always comes from the Reclamacoes counter. Data is set to the current time, which
        ' overwrites any value the caller gave.
        umaReclamacao.Numero = ProximoValor("Reclamacoes")
        umaReclamacao.Data = Now
        Executar("INSERT INTO Reclamacoes (ID, Numero, Carta_Porte, Data, TipoId, TipoEmbalagemId, Descricao, Operador) " &
                 "VALUES (@ID, @Numero, @Carta_Porte, @Data, @TipoId, @TipoEmbalagemId, @Descricao, @Operador)", umaReclamacao)
    End Sub

    Public Sub Alterar(umaReclamacao As Reclamacao)
        ' Numero, Data, Operador and the closing fields are left untouched here.
        Executar("UPDATE Reclamacoes SET Carta_Porte = @Carta_Porte, TipoId = @TipoId, TipoEmbalagemId = @TipoEmbalagemId, Descricao = @Descricao WHERE ID = @ID", umaReclamacao)
    End Sub

    Public Sub EliminarAnexo(umAnexo As ReclamacaoAnexo)
        Executar("DELETE FROM ReclamacoesAnexos WHERE Anexo = @Anexo", umAnexo)
    End Sub

    Public Sub InserirAnexo(umAnexo As ReclamacaoAnexo)
        ' RETURNING Anexo hands back the key the database assigns; Escalar reads it and it is
        ' stored on the attachment object.
        umAnexo.Anexo = CInt(Escalar("INSERT INTO ReclamacoesAnexos (Reclamacao, Numero, Nome, Caminho, Operador, Data) " &
                                     "VALUES (@Reclamacao, @Numero, @Nome, @Caminho, @Operador, @Agora) RETURNING Anexo", "Agora", Now, umAnexo))
    End Sub

    ''' <summary>
    ''' The shared start of both grid queries. It ends in WHERE, so every caller must append a
    ''' condition. The type key is cast to text to match TipoId, and LEFT JOIN keeps complaints with
    ''' no matching type, leaving TipoDescricao NULL. Anexos counts each complaint's attachments.
    ''' </summary>
    Private Const Grelha As String = "SELECT r.ID, r.Numero, r.Carta_Porte, r.Data, r.TipoId, t.Descricao AS TipoDescricao, r.Descricao, r.Operador, r.Fechada, " &
        "r.DataFecho, r.ObservacoesFecho, r.OperadorFecho, (SELECT COUNT(*) FROM ReclamacoesAnexos a WHERE a.Reclamacao = r.ID) AS Anexos " &
        "FROM Reclamacoes r LEFT JOIN TiposReclamacao t ON CAST(t.Tipo AS TEXT) = r.TipoId WHERE "

    Public Function ListaAbertas() As DataTable
        Return Tabela(Grelha & "r.Fechada = 0 ORDER BY r.Numero")
    End Function

    Public Function ListaHistorico(DataInicio As Date, DataFim As Date) As DataTable
        ' Both bounds compare calendar days only, so records from any time on DataFim are
        ' included.
        Return Tabela(Grelha & "date(r.Data) BETWEEN date(@DataInicio) AND date(@DataFim) ORDER BY r.Numero", "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

    Public Sub Reabrir(umaReclamacao As Reclamacao)
        Executar("UPDATE Reclamacoes SET Fechada = 0, DataFecho = NULL WHERE ID = @ID", umaReclamacao)
    End Sub

End Class
