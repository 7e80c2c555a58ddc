<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of every test class: each test gets a fresh temporary SQLite file through TRANSPORTES_DB,
''' and e-mail goes to a pickup folder (TRANSPORTES_SMTP_PASTA).
''' </summary>
Public MustInherit Class BaseDados
    Implements IDisposable

    Protected ReadOnly Ficheiro As String = IO.Path.Combine(IO.Path.GetTempPath(), "transportes-" & Guid.NewGuid().ToString("N") & ".db")
    Protected ReadOnly PastaEmails As String = IO.Path.Combine(IO.Path.GetTempPath(), "transportes-mail-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Environment.SetEnvironmentVariable("TRANSPORTES_DB", "Data Source=" & Ficheiro)
        Environment.SetEnvironmentVariable("TRANSPORTES_SMTP_PASTA", PastaEmails)
    End Sub

    ''' <summary>The texts of the e-mails written to the pickup folder.</summary>
    Protected Function EmailsEnviados() As List(Of String)
        If Not IO.Directory.Exists(PastaEmails) Then Return New List(Of String)
        Return IO.Directory.GetFiles(PastaEmails, "*.eml").Select(Function(f) IO.File.ReadAllText(f)).ToList()
    End Function

    ''' <summary>
    ''' Runs SQL on the test database: rows of lists that no BLL call writes, and checks of tables that no BLL call reads.
    ''' Values go in as @p0, @p1, …
    ''' </summary>
    Protected Function Sql(comando As String, ParamArray valores As Object()) As Object
        bllCargos.Lista()
        Using con As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & Ficheiro), cmd = con.CreateCommand()
            con.Open()
            cmd.CommandText = comando
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Dim valor = cmd.ExecuteScalar()
            Return If(TypeOf valor Is DBNull, Nothing, valor)
        End Using
    End Function

    ''' <summary>The text of a PDF made by the report stand-in.</summary>
    Protected Shared Function Texto(umPdf As EtiquetaPDFReturn) As String
        Return Text.Encoding.Latin1.GetString(umPdf.PDF)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        If IO.File.Exists(Ficheiro) Then IO.File.Delete(Ficheiro)
        If IO.Directory.Exists(PastaEmails) Then IO.Directory.Delete(PastaEmails, True)
    End Sub

End Class
