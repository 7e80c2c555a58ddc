''' <summary>
''' Base of every data-layer class: the SQLite connection (environment variable TRANSPORTES_DB, else
''' "Data Source=Transportes.db"), the schema run on a database's first connection, SQL with named
''' parameters, and the mapping of rows onto objects by column name = property name.
''' Parameters: each argument is either a name (String) followed by its value, or an object whose
''' properties give the values of the @names in the SQL. A list value fills "IN (@Name)".
''' </summary>
Public MustInherit Class dalBase

    ''' <summary>
    ''' Connection strings whose schema scripts have already run in this process; guarded by the
    ''' SyncLock in Abrir.
    ''' </summary>
    Private Shared ReadOnly Preparadas As New HashSet(Of String)
    ''' <summary>
    ''' ThreadStatic gives each thread its own current connection and transaction, so EmTransacao on
    ''' one thread never captures the commands of another.
    ''' </summary>
    <ThreadStatic> Private Shared _Ligacao As SqliteConnection
    <ThreadStatic> Private Shared _Transacao As SqliteTransaction

    Private Shared Function Abrir() As SqliteConnection
        Dim cs = Environment.GetEnvironmentVariable("TRANSPORTES_DB")
        ' An unset or empty variable falls back to the default data source.
        If String.IsNullOrEmpty(cs) Then cs = "Data Source=Transportes.db"
        Dim con As New SqliteConnection(cs)
        con.Open()
        ' The lock lets only the first connection to a given database run the scripts, even when
        ' several threads open it at once.
        SyncLock Preparadas
            If Not Preparadas.Contains(cs) Then
                Dim asm = GetType(dalBase).Assembly
                ' Scripts run in ordinal order of their resource names, so "Schema.02..." runs
                ' after "Schema.01...". They run again on the first connection of every new
                ' process, so each one must be safe to repeat.
                For Each nome In asm.GetManifestResourceNames().Where(Function(n) n.StartsWith("Schema.")).OrderBy(Function(n) n, StringComparer.Ordinal)
                    Using leitor As New IO.StreamReader(asm.GetManifestResourceStream(nome)), cmd = con.CreateCommand()
                        cmd.CommandText = leitor.ReadToEnd()
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' Recorded only after every script succeeded; a failing script leaves the database
                ' unmarked, so the next Abrir tries again.
                Preparadas.Add(cs)
            End If
        End SyncLock
        Return con
    End Function

    ''' <summary>Runs the action's SQL in one transaction: all of it is written, or none.</summary>
    Protected Shared Sub EmTransacao(acao As Action)
        ' Inside a transaction already, the action simply joins it; only the outermost call
        ' commits.
        If _Transacao IsNot Nothing Then
            acao()
            Return
        End If
        Using con = Abrir(), tx = con.BeginTransaction()
            _Ligacao = con
            _Transacao = tx
            Try
                acao()
                ' Commit is reached only when the action finishes; an exception skips it, and
                ' disposing the uncommitted transaction rolls it back.
                tx.Commit()
            Finally
                ' Cleared even on failure, so later calls on this thread open their own
                ' connections again.
                _Ligacao = Nothing
                _Transacao = Nothing
            End Try
        End Using
    End Sub

    Private Shared Function Correr(Of R)(sql As String, args As Object(), ler As Func(Of SqliteCommand, R)) As R
        ' Inside EmTransacao the thread's connection is reused; otherwise each call opens, and
        ' later closes, its own.
        Dim con = If(_Ligacao, Abrir())
        Try
            Using cmd = con.CreateCommand()
                cmd.Transaction = _Transacao
                cmd.CommandText = Preparar(cmd, sql, args)
                Return ler(cmd)
            End Using
        Finally
            ' Only a connection opened by this call is disposed; the transaction's connection is
            ' left to EmTransacao.
            If _Ligacao Is Nothing Then con.Dispose()
        End Try
    End Function

    Private Shared Function Preparar(cmd As SqliteCommand, sql As String, args As Object()) As String
        Dim valores As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim objetos As New List(Of Object)
        Dim i = 0
        ' A String in args is always read as a name, so each name must be followed by its value.
        ' Any other argument is an object whose properties supply values, and Nothing objects are
        ' skipped; for example, ("Agora", Now, umaLeitura) gives one named value and one object.
        While i < args.Length
            If TypeOf args(i) Is String Then
                valores(CStr(args(i))) = args(i + 1)
                i += 2
            Else
                If args(i) IsNot Nothing Then objetos.Add(args(i))
                i += 1
            End If
        End While
        ' Each @name is bound once even when the SQL uses it several times, as the upserts do;
        ' names compare without case.
        Dim feitos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Return Regex.Replace(sql, "@(\w+)",
            Function(m)
                Dim nome = m.Groups(1).Value
                If Not feitos.ContainsKey(nome) Then feitos(nome) = Parametro(cmd, nome, valores, objetos)
                Return feitos(nome)
            End Function)
    End Function

    Private Shared Function Parametro(cmd As SqliteCommand, nome As String, valores As Dictionary(Of String, Object), objetos As List(Of Object)) As String
        Dim valor As Object = Nothing
        ' Named values win; otherwise the first object with a public property of that name
        ' supplies the value. A name found nowhere is bound as NULL.
        If Not valores.TryGetValue(nome, valor) Then
            For Each o In objetos
                Dim p = o.GetType().GetProperty(nome, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If p IsNot Nothing Then
                    valor = p.GetValue(o)
                    Exit For
                End If
            Next
        End If
        ' Strings and byte arrays are enumerable but are single values, so only other collections
        ' are expanded.
        If TypeOf valor Is IEnumerable AndAlso Not TypeOf valor Is String AndAlso Not TypeOf valor Is Byte() Then
            Dim nomes As New List(Of String)
            For Each item In CType(valor, IEnumerable)
                Dim n = "@" & nome & "_" & nomes.Count
                cmd.Parameters.AddWithValue(n, ParaBase(item))
                nomes.Add(n)
            Next
            ' Three items give "@IDs_0,@IDs_1,@IDs_2"; an empty list gives NULL, so "IN (NULL)"
            ' matches no row.
            Return If(nomes.Count = 0, "NULL", String.Join(",", nomes))
        End If
        cmd.Parameters.AddWithValue("@" & nome, ParaBase(valor))
        Return "@" & nome
    End Function

    ''' <summary>A .NET value as SQLite stores it: dates and Guids as TEXT, Booleans and enums as INTEGER.</summary>
    Protected Shared Function ParaBase(valor As Object) As Object
        If valor Is Nothing Then Return DBNull.Value
        ' Seconds are the finest part kept, and the text sorts and compares in time order, which
        ' the date() and <= tests in the queries rely on.
        If TypeOf valor Is Date Then Return CDate(valor).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf valor Is Guid Then Return valor.ToString()
        If TypeOf valor Is Boolean Then Return If(CBool(valor), 1, 0)
        ' Decimals go as Double, so values with more digits than a Double holds are rounded.
        If TypeOf valor Is Decimal Then Return CDbl(valor)
        If TypeOf valor Is Char Then Return valor.ToString()
        If valor.GetType().IsEnum Then Return Convert.ToInt64(valor)
        Return valor
    End Function

    ''' <summary>Runs SQL that changes rows and returns how many it changed.</summary>
    Protected Shared Function Executar(sql As String, ParamArray args As Object()) As Integer
        Return Correr(sql, args, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ''' <summary>The first column of the first row, or Nothing.</summary>
    Protected Shared Function Escalar(sql As String, ParamArray args As Object()) As Object
        Dim valor = Correr(sql, args, Function(cmd) cmd.ExecuteScalar())
        ' A SQL NULL comes back as Nothing, the same as no row.
        Return If(TypeOf valor Is DBNull, Nothing, valor)
    End Function

    ''' <summary>Advances the named counter and returns its new value (1 the first time).</summary>
    Protected Shared Function ProximoValor(Contador As String) As Long
        Dim valor As Long
        EmTransacao(Sub()
                        ' Creates the counter at 0 if it is missing, so its first advance returns
                        ' 1.
                        Executar("INSERT INTO Contadores (Nome, Valor) VALUES (@Nome, 0) ON CONFLICT(Nome) DO NOTHING", "Nome", Contador)
                        Executar("UPDATE Contadores SET Valor = Valor + 1 WHERE Nome = @Nome", "Nome", Contador)
                        ' Read back inside the same transaction, after the increment.
                        valor = CLng(Escalar("SELECT Valor FROM Contadores WHERE Nome = @Nome", "Nome", Contador))
                    End Sub)
        Return valor
    End Function

    ''' <summary>The rows as a DataTable, with column types taken from the declared column types.</summary>
    Protected Shared Function Tabela(sql As String, ParamArray args As Object()) As DataTable
        Return Correr(sql, args,
            Function(cmd)
                Dim dt As New DataTable()
                Using dr = cmd.ExecuteReader()
                    ' All rows are read before any column is created, because a column's type may
                    ' depend on its values.
                    Dim linhas As New List(Of Object())
                    While dr.Read()
                        Dim valores(dr.FieldCount - 1) As Object
                        dr.GetValues(valores)
                        linhas.Add(valores)
                    End While
                    For c = 0 To dr.FieldCount - 1
                        Dim col = c
                        ' Past the last row a computed column (no declared type) reports "BLOB": its values decide then.
                        Dim tipo = If(dr.GetDataTypeName(c) = "BLOB" AndAlso linhas.Any(Function(l) Not TypeOf l(col) Is DBNull AndAlso Not TypeOf l(col) Is Byte()), Nothing, TipoDeclarado(dr.GetDataTypeName(c)))
                        If tipo Is Nothing Then
                            Dim primeiro = linhas.Select(Function(l) l(col)).FirstOrDefault(Function(v) Not TypeOf v Is DBNull)
                            ' With no value, the column is String; a Double anywhere makes it
                            ' Decimal, so mixed integers and reals fit; otherwise the first
                            ' value's type is used, e.g. Long for COUNT(*).
                            tipo = If(primeiro Is Nothing, GetType(String), If(linhas.Any(Function(l) TypeOf l(col) Is Double), GetType(Decimal), primeiro.GetType()))
                        End If
                        dt.Columns.Add(dr.GetName(c), tipo)
                    Next
                    For Each l In linhas
                        Dim linha = dt.NewRow()
                        For c = 0 To l.Length - 1
                            ' NULLs stay DBNull; other values are converted to the column's type,
                            ' e.g. DATETIME text into a Date.
                            linha(c) = If(TypeOf l(c) Is DBNull, DBNull.Value, Converter(l(c), dt.Columns(c).DataType))
                        Next
                        dt.Rows.Add(linha)
                    Next
                End Using
                Return dt
            End Function)
    End Function

    Private Shared Function TipoDeclarado(nome As String) As Type
        ' If() turns a missing type name into "", and names not listed, such as VARCHAR, return
        ' Nothing so that the values decide the type.
        Select Case If(nome, "").ToUpperInvariant()
            Case "INTEGER", "INT" : Return GetType(Integer)
            Case "BIGINT" : Return GetType(Long)
            Case "SMALLINT" : Return GetType(Short)
            Case "TINYINT" : Return GetType(Byte)
            Case "BOOLEAN", "BIT" : Return GetType(Boolean)
            Case "REAL", "DECIMAL", "NUMERIC", "MONEY" : Return GetType(Decimal)
            Case "DATETIME", "DATE" : Return GetType(Date)
            Case "GUID", "UNIQUEIDENTIFIER" : Return GetType(Guid)
            Case "TEXT" : Return GetType(String)
            Case "BLOB" : Return GetType(Byte())
        End Select
        Return Nothing
    End Function

    ''' <summary>The first column of the rows, as text.</summary>
    Protected Shared Function Textos(sql As String, ParamArray args As Object()) As List(Of String)
        ' Only the first column is used, and every value becomes text.
        Return Tabela(sql, args).AsEnumerable().Select(Function(r) r(0).ToString()).ToList()
    End Function

    ''' <summary>Rows mapped onto new objects of T, each column onto the property of the same name.</summary>
    Protected Shared Function ListaDe(Of T As New)(sql As String, ParamArray args As Object()) As List(Of T)
        Dim lst As New List(Of T)
        For Each linha As DataRow In Tabela(sql, args).Rows
            lst.Add(Mapear(Of T)(linha))
        Next
        Return lst
    End Function

    ''' <summary>The first row as an object of T, or Nothing.</summary>
    Protected Shared Function FichaDe(Of T As New)(sql As String, ParamArray args As Object()) As T
        ' Every row is mapped before the first is taken; with no rows, the result is Nothing for
        ' class types.
        Return ListaDe(Of T)(sql, args).FirstOrDefault()
    End Function

    ''' <summary>One row onto a new object of T.</summary>
    Protected Shared Function Mapear(Of T As New)(linha As DataRow) As T
        Dim obj As New T
        For Each col As DataColumn In linha.Table.Columns
            ' Column names match properties without regard to case.
            Dim p = GetType(T).GetProperty(col.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            ' Columns with no writable property, and NULL values, are skipped, so those properties
            ' keep what the constructor set.
            If p Is Nothing OrElse Not p.CanWrite OrElse TypeOf linha(col) Is DBNull Then Continue For
            p.SetValue(obj, Converter(linha(col), p.PropertyType))
        Next
        Return obj
    End Function

    ''' <summary>A value read from SQLite as the given .NET type.</summary>
    Protected Shared Function Converter(valor As Object, tipo As Type) As Object
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return Nothing
        ' A Nullable target is converted as its underlying type, e.g. Integer? as Integer.
        tipo = If(Nullable.GetUnderlyingType(tipo), tipo)
        If tipo.IsInstanceOfType(valor) Then Return valor
        If tipo Is GetType(Guid) Then Return Guid.Parse(valor.ToString())
        If tipo Is GetType(Date) Then Return Date.Parse(valor.ToString(), CultureInfo.InvariantCulture)
        ' Text counts as true when it is "1" or "true" in any case; numbers count as true when
        ' non-zero.
        If tipo Is GetType(Boolean) Then Return If(TypeOf valor Is String, valor.ToString() = "1" OrElse String.Equals(valor.ToString(), "true", StringComparison.OrdinalIgnoreCase), Convert.ToInt64(valor) <> 0)
        If tipo Is GetType(Char) Then Return If(valor.ToString().Length > 0, valor.ToString()(0), Nothing)
        If tipo Is GetType(String) Then Return Convert.ToString(valor, CultureInfo.InvariantCulture)
        ' Enums accept a name, in any case, or a number.
        If tipo.IsEnum Then Return If(TypeOf valor Is String, [Enum].Parse(tipo, valor.ToString(), True), [Enum].ToObject(tipo, Convert.ToInt64(valor)))
        ' The rest, e.g. Long to Integer or Double to Decimal, go through ChangeType with the
        ' invariant culture.
        Return Convert.ChangeType(valor, tipo, CultureInfo.InvariantCulture)
    End Function

End Class
