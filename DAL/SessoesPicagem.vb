''' <summary>
''' Scan sessions (SessoesPicagem; a new one is numbered here) with their reads, boxes and errors.
''' </summary>
Public Class SessoesPicagem
    Inherits dalBase

    Private Shared ReadOnly Instancia As New SessoesPicagem

    Public Shared Function GetInstance() As SessoesPicagem
        Return Instancia
    End Function

    Public Sub Inserir(umaSesso As SessaoPicagem)
        ' The session number comes from the SessoesPicagem counter, whatever the caller had set:
        ' the first session is "1", then "2" and so on.
        umaSesso.Sessao = ProximoValor("SessoesPicagem").ToString()
        ' The opening time is the server's clock, not the caller's.
        umaSesso.Data = Now
        Executar("INSERT INTO SessoesPicagem (Sessao, Empresa, Filial, Operador, Data) VALUES (@Sessao, @Empresa, @Filial, @Operador, @Data)", umaSesso)
    End Sub

    Public Sub InserirLeitura(umaLeitura As Picagem)
        ' Named values win over object properties in dalBase, so the Data column always gets the
        ' current time; Sessao, CartaPorte, BarCode and Operador come from the read.
        Executar("INSERT INTO SessoesPicagemLeituras (Sessao, CartaPorte, BarCode, Operador, Data) VALUES (@Sessao, @CartaPorte, @BarCode, @Operador, @Agora)",
                 "Agora", Now, umaLeitura)
    End Sub

    ''' <summary>Stores the reads of open sessions that were not read there before; each other read comes back as an error.</summary>
    Public Function InserirLeituras(leituras As List(Of Picagem)) As List(Of ErroPicagem)
        Dim erros As New List(Of ErroPicagem)
        EmTransacao(Sub()
                        For Each umaLeitura In leituras
                            Dim erro As String = Nothing
                            ' A read is refused when its session is missing or has Fechada set;
                            ' this is checked before the duplicate test.
                            If CInt(Escalar("SELECT COUNT(*) FROM SessoesPicagem WHERE Sessao = @Sessao AND Fechada = 0", umaLeitura)) = 0 Then
                                erro = "A sessão " & umaLeitura.Sessao & " não existe ou está fechada."
                            ElseIf CInt(Escalar("SELECT COUNT(*) FROM SessoesPicagemLeituras WHERE Sessao = @Sessao AND BarCode = @BarCode", umaLeitura)) > 0 Then
                                erro = "O código " & umaLeitura.BarCode & " já foi lido nesta sessão."
                            End If
                            If erro Is Nothing Then
                                ' InserirLeitura joins the transaction opened above, because
                                ' dalBase keeps it for the current thread.
                                InserirLeitura(umaLeitura)
                            Else
                                erros.Add(New ErroPicagem With {.BarCode = umaLeitura.BarCode, .Erro = erro})
                            End If
                        Next
                    End Sub)
        ' An empty list means every read was stored; refused reads do not stop the others.
        Return erros
    End Function

    Public Sub InserirCaixa(umaCaixa As SessaoPicagemCaixa)
        Executar("INSERT INTO SessoesPicagemCaixas (Sessao, CartaPorte, Barcode, Operador, Data) VALUES (@Sessao, @CartaPorte, @Barcode, @Operador, @Agora)",
                 "Agora", Now, umaCaixa)
    End Sub

    Public Sub InserirErro(umErro As SessaoPicagemErro)
        Executar("INSERT INTO SessoesPicagemErros (Sessao, Barcode, Erro, Operador, Data) VALUES (@Sessao, @Barcode, @Erro, @Operador, @Agora)", "Agora", Now, umErro)
    End Sub

    ''' <summary>The session with its reads.</summary>
    Public Function Ficha(Sessao As String) As SessaoPicagem
        ' Nothing when no session has that number, and then no reads are fetched.
        Dim umaSessao = FichaDe(Of SessaoPicagem)("SELECT * FROM SessoesPicagem WHERE Sessao = @Sessao", "Sessao", Sessao)
        If umaSessao IsNot Nothing Then
            umaSessao.Leituras = ListaDe(Of Picagem)("SELECT * FROM SessoesPicagemLeituras WHERE Sessao = @Sessao ORDER BY ID", "Sessao", Sessao)
        End If
        Return umaSessao
    End Function

    Public Function Lista(Empresa As String, Filial As String) As List(Of SessaoPicagem)
        ' Passing Nothing as Dia makes "@Dia IS NULL" true, so sessions of every day are listed.
        Return Lista(Empresa, Nothing, Filial)
    End Function

    ''' <summary>The sessions of a company and branch; with a day, only those opened that day.</summary>
    Public Function Lista(Empresa As String, Dia As Date?, Filial As String) As List(Of SessaoPicagem)
        ' date() on both sides compares only the day; the newest sessions come first.
        Return ListaDe(Of SessaoPicagem)("SELECT * FROM SessoesPicagem WHERE Empresa = @Empresa AND Filial = @Filial AND (@Dia IS NULL OR date(Data) = date(@Dia)) " &
                                         "ORDER BY Data DESC", "Empresa", Empresa, "Dia", Dia, "Filial", Filial)
    End Function

    Public Sub Fechar(Sessao As String)
        ' Only marks the session closed and stamps DataFecho; from then on InserirLeituras refuses
        ' reads for it.
        Executar("UPDATE SessoesPicagem SET Fechada = 1, DataFecho = @Agora WHERE Sessao = @Sessao", "Agora", Now, "Sessao", Sessao)
    End Sub

    Public Sub EliminarCartaPorte(SessaoPicagem As String, CartaPorte As String, Operador As String)
        EmTransacao(Sub()
                        ' The reads and boxes of the CartaPorte are deleted in one transaction, so
                        ' both go or neither does; the session's errors are left as they are.
                        For Each nome In {"SessoesPicagemLeituras", "SessoesPicagemCaixas"}
                            Executar("DELETE FROM " & nome & " WHERE Sessao = @Sessao AND CartaPorte = @CartaPorte", "Sessao", SessaoPicagem, "CartaPorte", CartaPorte)
                        Next
                    End Sub)
    End Sub

End Class
