''' <summary>
''' Stand-in for the report renderer: each function writes the data it is given as text lines into a
''' small PDF (EscritorPDF): reports on A4 pages under a title, labels a quarter of A4 each.
''' </summary>
Public Class Gerar

    Public Shared Function GerarEtiquetaPDF(dt As DataTable, Formato As FormatoEtiqueta, Posicao As Short) As List(Of EtiquetaPDFReturn)
        Return dt.Rows.Cast(Of DataRow)().Select(Function(Linha) Etiquetas({Campos(Linha)}, Formato, Posicao)).ToList()
    End Function

    Public Shared Function GerarEtiquetaPDFResumo(dt As DataTable, Formato As FormatoEtiqueta, Posicao As Short) As EtiquetaPDFReturn
        Return Documento("Resumo de etiquetas", Linhas(dt))
    End Function

    Public Shared Function GerarFechoDia(dt As DataTable, Dia As Date, Cliente As clsUtilizadores, Morada As String) As EtiquetaPDFReturn
        Return Documento($"Fecho do dia {Dia:dd/MM/yyyy}", {$"{Cliente.Username} - {Cliente.Nome}", Morada, ""}.Concat(Linhas(dt)))
    End Function

    Public Shared Function GerarGuiaEsperaLevantamento(dt As DataTable) As EtiquetaPDFReturn
        Return Documento("Guia de espera de levantamento", Linhas(dt))
    End Function

    Public Shared Function ImprimirReclamacao(Carta As clsCartas_Porte) As EtiquetaPDFReturn
        Return Documento($"Reclamação {Carta.CartaPorte}", Linhas(Carta))
    End Function

    Public Shared Function GerarGuiaEntregasCOD(Estafeta As String, Data As Date, Lista As List(Of clsEstafetasEntregasCOD)) As EtiquetaPDFReturn
        Return Documento($"Guia de entregas à cobrança {Estafeta} {Data:dd/MM/yyyy}", Linhas(Lista))
    End Function

    Public Shared Function GerarGuiaEntregasCODTodos(Data As Date, Lista As List(Of clsEstafetasEntregasCOD)) As EtiquetaPDFReturn
        Return Documento($"Guia de entregas à cobrança {Data:dd/MM/yyyy}", Linhas(Lista))
    End Function

    Public Shared Function GerarAceitacaoTermosEAlertas(umRegisto As UtilizadorTermoEAlerta) As EtiquetaPDFReturn
        Return Documento("Aceitação de termos e alertas", Linhas(umRegisto))
    End Function

    Public Shared Function ImprimirTabela(dta As DataTable, Tipo As String, Agrupar As Boolean) As EtiquetaPDFReturn
        Return Documento($"Tabela de preços {Tipo}", Linhas(dta, Agrupar))
    End Function

    Public Shared Function GerarPedidoExpedicaoReportPDF(ds As DataSet) As EtiquetaPDFReturn
        Return Documento("Pedido de expedição", ds.Tables.Cast(Of DataTable)().SelectMany(Function(t) {"", t.TableName}.Concat(Linhas(t))))
    End Function

    Public Shared Function GerarEtiquetaLogisticaPDF(Dados As List(Of Classes.Logistica.clsCaixa)) As EtiquetaPDFReturn
        Return Etiquetas(Dados.Select(Function(Caixa) Linhas(Caixa)), FormatoEtiqueta.A6)
    End Function

    Public Shared Function GerarEtiquetaLogisticaPackingListPDF(dt As DataTable) As EtiquetaPDFReturn
        Return Etiquetas(dt.Rows.Cast(Of DataRow)().Select(AddressOf Campos), FormatoEtiqueta.A6)
    End Function

    Public Shared Function GerarEtiquetaEntradaCaixaPDF(PackingList As String) As EtiquetaPDFReturn
        Return Etiquetas({New String() {$"Packing list: {PackingList}"}}, FormatoEtiqueta.A6)
    End Function

    Public Shared Function GerarGuiaEstafetaRecolhas(Nome As String, Dia As Date, Recolhas As List(Of Recolha)) As EtiquetaPDFReturn
        Return Documento($"Guia de recolhas {Nome} {Dia:dd/MM/yyyy}", Linhas(Recolhas))
    End Function

    ''' <summary>One closing sheet for the branch and one for the centre that takes the line over.</summary>
    Public Shared Function GerarCTTFecho(Sessao As SessaoPicagem, Filial As clsMorada, FilialMudancaLinha As clsMorada) As List(Of EtiquetaPDFReturn)
        Return {Filial, FilialMudancaLinha}.Select(Function(Morada) Documento("Fecho CTT Expresso", Linhas(Morada).Append("").Concat(Linhas(Sessao)))).ToList()
    End Function

    Public Shared Function ImprimirSessao(Sessao As SessaoPicagem) As EtiquetaPDFReturn
        Return Documento("Sessão de picagem", Linhas(Sessao))
    End Function

    ''' <summary>A4 pages, the title on each, the lines below it over as many pages as they need.</summary>
    Private Shared Function Documento(Titulo As String, Texto As IEnumerable(Of String)) As EtiquetaPDFReturn
        Dim Pdf As New EscritorPDF
        Dim Resto = Texto.ToList()
        Do
            Pdf.NovaPagina(595, 842)
            Pdf.Escrever(40, 802, 515, 20, 14, {Titulo})
            Resto = Pdf.Escrever(40, 776, 515, 736, 9, Resto)
        Loop While Resto.Count > 0
        Return New EtiquetaPDFReturn With {.PDF = Pdf.Bytes()}
    End Function

    ''' <summary>
    ''' One label per block, each a quarter of A4: on its own A6 page, or on A4 sheets filling the
    ''' quarters in order from Posicao (1 to 4, top left first).
    ''' </summary>
    Private Shared Function Etiquetas(Blocos As IEnumerable(Of IEnumerable(Of String)), Formato As FormatoEtiqueta, Optional Posicao As Short = 1) As EtiquetaPDFReturn
        Dim Pdf As New EscritorPDF
        Dim PorPagina = If(Formato = FormatoEtiqueta.A4, 4, 1)
        Dim Quarto = If(Formato = FormatoEtiqueta.A4, (Math.Max(1, CInt(Posicao)) - 1) Mod 4, 0)
        Dim Primeira = True
        For Each Bloco In Blocos
            If Primeira OrElse Quarto Mod PorPagina = 0 Then Pdf.NovaPagina(If(PorPagina = 4, 595, 297), If(PorPagina = 4, 842, 421))
            Dim Lugar = Quarto Mod PorPagina
            Pdf.Escrever(15 + (Lugar Mod 2) * 297, If(PorPagina = 4, 842, 421) - 15 - (Lugar \ 2) * 421, 267, 391, 9, Bloco)
            Quarto += 1
            Primeira = False
        Next
        Return New EtiquetaPDFReturn With {.PDF = Pdf.Bytes()}
    End Function

    Private Shared Function Campos(Linha As DataRow) As IEnumerable(Of String)
        Return Linha.Table.Columns.Cast(Of DataColumn)().Select(Function(c) $"{c.ColumnName}: {Linha(c)}")
    End Function

    ''' <summary>
    ''' A line of the column names, then a line of values per row; grouped, the first column's value
    ''' heads each run of rows instead of repeating on them.
    ''' </summary>
    Private Shared Function Linhas(Tabela As DataTable, Optional Agrupar As Boolean = False) As List(Of String)
        Dim Colunas = Tabela.Columns.Cast(Of DataColumn)().Skip(If(Agrupar, 1, 0)).ToList()
        Dim Resultado As New List(Of String) From {String.Join(" | ", Colunas.Select(Function(c) c.ColumnName))}
        Dim Grupo As String = Nothing
        For Each Linha As DataRow In Tabela.Rows
            If Agrupar AndAlso Linha(0).ToString() <> Grupo Then
                Grupo = Linha(0).ToString()
                Resultado.Add(Grupo)
            End If
            Resultado.Add(String.Join(" | ", Colunas.Select(Function(c) Linha(c).ToString())))
        Next
        Return Resultado
    End Function

    ''' <summary>
    ''' The object's filled public properties as "Name: value" lines; a list's items, and nested
    ''' objects (two levels down), below their name, indented.
    ''' </summary>
    Private Shared Function Linhas(Objeto As Object, Optional Nivel As Integer = 0) As List(Of String)
        Dim Resultado As New List(Of String)
        Dim Recuo = New String(" "c, Nivel * 2)
        If Objeto Is Nothing Then Return Resultado
        If Simples(Objeto) Then
            Resultado.Add(Recuo & Objeto.ToString())
        ElseIf TypeOf Objeto Is IEnumerable Then
            For Each Item In CType(Objeto, IEnumerable)
                If Not Simples(Item) Then Resultado.Add(Recuo & "-")
                Resultado.AddRange(Linhas(Item, Nivel + If(Simples(Item), 0, 1)))
            Next
        Else
            For Each Propriedade In Objeto.GetType().GetProperties().Where(Function(p) p.GetIndexParameters().Length = 0)
                Dim Valor = Propriedade.GetValue(Objeto)
                If Valor Is Nothing OrElse TypeOf Valor Is Byte() OrElse Valor.ToString() = "" Then Continue For
                If Simples(Valor) Then
                    Resultado.Add($"{Recuo}{Propriedade.Name}: {Valor}")
                ElseIf Nivel < 2 Then
                    Resultado.Add($"{Recuo}{Propriedade.Name}:")
                    Resultado.AddRange(Linhas(Valor, Nivel + 1))
                End If
            Next
        End If
        Return Resultado
    End Function

    Private Shared Function Simples(Valor As Object) As Boolean
        Return Valor Is Nothing OrElse Valor.GetType().IsPrimitive OrElse Valor.GetType().IsEnum OrElse TypeOf Valor Is String OrElse TypeOf Valor Is Date OrElse TypeOf Valor Is Decimal OrElse TypeOf Valor Is Guid
    End Function
End Class
