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

    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        If IO.File.Exists(Ficheiro) Then IO.File.Delete(Ficheiro)
        If IO.Directory.Exists(PastaEmails) Then IO.Directory.Delete(PastaEmails, True)
    End Sub

End Class
