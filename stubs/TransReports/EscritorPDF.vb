''' <summary>
''' Part of the stand-in for the report renderer: the one minimal PDF writer every report uses,
''' text lines in Helvetica on pages of a given size (points).
''' </summary>
Friend Class EscritorPDF
    Private ReadOnly Paginas As New List(Of (Largura As Integer, Altura As Integer, Conteudo As Text.StringBuilder))

    Friend Sub NovaPagina(Largura As Integer, Altura As Integer)
        Paginas.Add((Largura, Altura, New Text.StringBuilder))
    End Sub

    ''' <summary>
    ''' Writes the lines, cut to the box's width, from the box's top down on the last page, as many as
    ''' fit in its height; returns the ones that did not fit.
    ''' </summary>
    Friend Function Escrever(x As Integer, Topo As Integer, Largura As Integer, Altura As Integer, Tamanho As Integer, Linhas As IEnumerable(Of String)) As List(Of String)
        Dim Cabem = Math.Max(1, Largura * 9 \ (Tamanho * 5))
        Dim Partes = Linhas.SelectMany(Function(l) Cortar(If(l, ""), Cabem)).ToList()
        Dim Entrelinha = Tamanho + 3
        Dim Quantas = Math.Min(Partes.Count, Altura \ Entrelinha)
        For i = 0 To Quantas - 1
            Paginas.Last().Conteudo.Append($"BT /F1 {Tamanho} Tf {x} {Topo - Tamanho - i * Entrelinha} Td ({Escapar(Partes(i))}) Tj ET" & vbLf)
        Next
        Return Partes.Skip(Quantas).ToList()
    End Function

    Private Shared Function Cortar(Linha As String, Cabem As Integer) As IEnumerable(Of String)
        If Linha.Length <= Cabem Then Return {Linha}
        Return Enumerable.Range(0, (Linha.Length + Cabem - 1) \ Cabem).Select(Function(i) Linha.Substring(i * Cabem, Math.Min(Cabem, Linha.Length - i * Cabem)))
    End Function

    Private Shared Function Escapar(Texto As String) As String
        Return Texto.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
    End Function

    ''' <summary>The document: catalog, page tree, the font, each page with its content, the xref table and trailer.</summary>
    Friend Function Bytes() As Byte()
        Dim Objetos As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
        Dim Filhas As New List(Of String)
        For Each Pagina In Paginas
            Dim Conteudo = Pagina.Conteudo.ToString()
            Filhas.Add($"{Objetos.Count + 1} 0 R")
            Objetos.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {Pagina.Largura} {Pagina.Altura}] /Resources << /Font << /F1 3 0 R >> >> /Contents {Objetos.Count + 2} 0 R >>")
            Objetos.Add($"<< /Length {Text.Encoding.Latin1.GetByteCount(Conteudo)} >>" & vbLf & "stream" & vbLf & Conteudo & "endstream")
        Next
        Objetos(1) = $"<< /Type /Pages /Kids [{String.Join(" ", Filhas)}] /Count {Filhas.Count} >>"
        Using Saida As New IO.MemoryStream
            Dim Escreve = Sub(s As String) Saida.Write(Text.Encoding.Latin1.GetBytes(s))
            Escreve("%PDF-1.4" & vbLf)
            Dim Posicoes As New List(Of Long)
            For i = 0 To Objetos.Count - 1
                Posicoes.Add(Saida.Position)
                Escreve($"{i + 1} 0 obj" & vbLf & Objetos(i) & vbLf & "endobj" & vbLf)
            Next
            Dim Xref = Saida.Position
            Escreve($"xref{vbLf}0 {Objetos.Count + 1}{vbLf}0000000000 65535 f {vbLf}")
            For Each Posicao In Posicoes
                Escreve($"{Posicao:D10} 00000 n {vbLf}")
            Next
            Escreve($"trailer{vbLf}<< /Size {Objetos.Count + 1} /Root 1 0 R >>{vbLf}startxref{vbLf}{Xref}{vbLf}%%EOF{vbLf}")
            Return Saida.ToArray()
        End Using
    End Function
End Class
