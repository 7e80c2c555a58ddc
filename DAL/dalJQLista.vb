''' <summary>
''' Returns one page of any table or view for a grid, with the record and page totals. Names from
''' the caller never reach the SQL as given. The table is looked up in sqlite_master and each column
''' in the table's real column list, and the stored, quoted spelling is used. The search text, page
''' size and offset go in as parameters.
''' </summary>
Public Class dalJQLista
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalJQLista

    Public Shared Function GetInstance() As dalJQLista
        Return Instancia
    End Function

    ''' <summary>
    ''' Maps each condition code to the SQL after the column, matched case-insensitively; || is
    ''' SQLite concatenation, so bw with 'AB' becomes LIKE 'AB%'.
    ''' </summary>
    Private Shared ReadOnly Condicoes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"eq", "= @Texto"}, {"ne", "<> @Texto"}, {"lt", "< @Texto"}, {"le", "<= @Texto"}, {"gt", "> @Texto"}, {"ge", ">= @Texto"},
        {"bw", "LIKE @Texto || '%'"}, {"ew", "LIKE '%' || @Texto"}, {"cn", "LIKE '%' || @Texto || '%'"}, {"nc", "NOT LIKE '%' || @Texto || '%'"}}

    ''' <summary>
    ''' One page (from 1) of the table, sorted by Campo_Ordenacao (else Chave), ascending when Ordem, filtered by
    ''' Pesquisa_Campo, Pesquisa_Condicao (eq, ne, lt, le, gt, ge, bw, ew, cn, nc) and Pesquisa_Texto. Table and column
    ''' names must be those of the database, which are the ones written into the SQL.
    ''' </summary>
    Public Function Lista(Tabela As String, Chave As String, Pagina As Short, Tamanho As Short, Campo_Ordenacao As String, Ordem As Boolean,
                          Pesquisa_Campo As String, Pesquisa_Texto As String, Pesquisa_Condicao As String) As clsJQLista
        Dim nome = CStr(Escalar("SELECT name FROM sqlite_master WHERE type IN ('table', 'view') AND name = @Tabela COLLATE NOCASE", "Tabela", Tabela))
        If nome Is Nothing Then Throw New ArgumentException("Tabela desconhecida: " & Tabela)
        ' LIMIT 0 reads no rows but still yields the columns, which are the list every column name
        ' must match.
        Dim colunas = dalBase.Tabela("SELECT * FROM """ & nome & """ LIMIT 0").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList()
        Dim Coluna = Function(c As String)
                         Dim certa = colunas.FirstOrDefault(Function(n) String.Equals(n, c, StringComparison.OrdinalIgnoreCase))
                         If certa Is Nothing Then Throw New ArgumentException("Coluna desconhecida: " & c)
                         Return """" & certa & """"
                     End Function

        Dim filtro = ""
        If Not String.IsNullOrEmpty(Pesquisa_Campo) Then
            ' If() turns a null condition into the empty key, so it fails with this
            ' ArgumentException rather than the dictionary's null-key error.
            If Not Condicoes.ContainsKey(If(Pesquisa_Condicao, "")) Then Throw New ArgumentException("Condição desconhecida: " & Pesquisa_Condicao)
            filtro = " WHERE " & Coluna(Pesquisa_Campo) & " " & Condicoes(Pesquisa_Condicao)
        End If
        ' The key column is added as a tie-breaker, so rows with equal sort values keep one order
        ' across pages.
        Dim ordenacao = " ORDER BY " & Coluna(If(String.IsNullOrEmpty(Campo_Ordenacao), Chave, Campo_Ordenacao)) & If(Ordem, " ASC", " DESC") & ", " & Coluna(Chave)
        Dim de = " FROM """ & nome & """" & filtro

        Dim resultado As New clsJQLista With {.Pagina = Pagina, .TotalRegistos = CInt(Escalar("SELECT COUNT(*)" & de, "Texto", Pesquisa_Texto))}
        ' For example, 45 records at size 20 give Ceiling(2.25) = 3 pages, and size 0 gives 0
        ' pages instead of a division by zero.
        resultado.TotalPaginas = If(Tamanho > 0, CInt(Math.Ceiling(resultado.TotalRegistos / Tamanho)), 0)
        ' Page 3 at size 20 skips (3 - 1) × 20 = 40 rows, and a page of 0 or below is read as page
        ' 1.
        resultado.Linhas = dalBase.Tabela("SELECT *" & de & ordenacao & " LIMIT @Tamanho OFFSET @Inicio",
                                          "Texto", Pesquisa_Texto, "Tamanho", Tamanho, "Inicio", Math.Max(Pagina - 1, 0) * Tamanho)
        Return resultado
    End Function

End Class
