''' <summary>
''' Complaint operations delegate to DAL.Reclamacoes.GetInstance. Guard checks run before closing,
''' reopening and attachment changes, while Gravar, Inserir and Alterar pass records through
''' unchecked. Each attachment exists both as a database row and as a file under the configured
''' PastaAnexos folder. Insertion copies the file in before writing the row, and deletion removes
''' the row before the file.
''' </summary>
Public Class Reclamacoes

    Public Shared Function Valida(ByVal umaReclamacao As Classes.Reclamacao) As Boolean
        Dim strMsg As String = ""

        ' Only Nothing is rejected, and strMsg is never appended to, so any non-null complaint
        ' returns True.
        If umaReclamacao Is Nothing Then
            Throw New Exception("Reclamação inválida.")
        End If

        If strMsg <> "" Then
            Throw New Exception(strMsg)
        End If

        Return True

    End Function

    Public Shared Function getTiposReclamacao() As List(Of Classes.TipoReclamacao)
        Return DAL.Reclamacoes.GetInstance.getTiposReclamacao
    End Function
    Public Shared Function getTipoReclamacao(ByVal Tipo As Short) As Classes.TipoReclamacao
        Return DAL.Reclamacoes.GetInstance.getTipoReclamacao(Tipo)
    End Function


    Public Shared Sub Gravar(ByVal umaReclamacao As Classes.Reclamacao)
        DAL.Reclamacoes.GetInstance.Gravar(umaReclamacao)

    End Sub

    ''' <summary>
    ''' Closing requires closing notes, so an empty or null ObservacoesFecho throws before the data
    ''' layer sees the record.
    ''' </summary>
    Public Shared Sub Fechar(ByVal umaReclamacao As Classes.Reclamacao)
        If umaReclamacao Is Nothing Then Throw New Exception("Reclamação inválida")

        If String.IsNullOrEmpty(umaReclamacao.ObservacoesFecho) Then
            Throw New Exception("Tem de especificar a descrição do fecho")
        End If

        DAL.Reclamacoes.GetInstance.Fechar(umaReclamacao)

    End Sub


    Public Shared Sub Inserir(ByVal umaReclamacao As Classes.Reclamacao)
        DAL.Reclamacoes.GetInstance.Inserir(umaReclamacao)
    End Sub

    Public Shared Sub Alterar(ByVal umaReclamacao As Classes.Reclamacao)
        DAL.Reclamacoes.GetInstance.Alterar(umaReclamacao)
    End Sub

    Public Shared Sub EliminarAnexo(ByVal umAnexo As Classes.ReclamacaoAnexo)
        If umAnexo Is Nothing Then Throw New Exception("Anexo inválido")
        If Not umAnexo.Anexo.HasValue Then Throw New Exception("ID do anexo inválido")
        If String.IsNullOrEmpty(umAnexo.Operador) Then Throw New Exception("Operador inválido")

        DAL.Reclamacoes.GetInstance.EliminarAnexo(umAnexo)
        'Depois, elimina o ficheiro físico
        Try
            IO.File.Delete(umAnexo.Caminho)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub InserirAnexo(ByVal umAnexo As Classes.ReclamacaoAnexo)
        If umAnexo Is Nothing Then Throw New Exception("Anexo inválido")
        If Not umAnexo.Reclamacao.HasValue Then Throw New Exception("Reclamação inválida")
        If Not IO.File.Exists(umAnexo.Caminho) Then Throw New Exception("O ficheiro original não foi encontrado")
        If String.IsNullOrEmpty(umAnexo.Operador) Then Throw New Exception("Operador inválido")
        ' All input checks, including the root attachment folder, run before anything is copied,
        ' so a failure here leaves no file behind.
        If Not IO.Directory.Exists(BLL.bllConfiguracao.Parametros.PastaAnexos) Then
            Throw New Exception("A pasta dos anexos não foi encontrada")
        End If

        'Copia o ficheiro físico primeiro, com outro nome
        Dim strPastaAfinal As String = IO.Path.Combine(BLL.bllConfiguracao.Parametros.PastaAnexos, umAnexo.Numero)
        If Not IO.Directory.Exists(strPastaAfinal) Then IO.Directory.CreateDirectory(strPastaAfinal)
        Dim finfo As New IO.FileInfo(umAnexo.Caminho)
        ' Nome keeps the original file name, while Caminho becomes a new GUID name with the same
        ' extension: foto.jpg is stored as PastaAnexos\Numero\<guid>.jpg, so files with the same
        ' name never collide. The caller's object is changed in place.
        umAnexo.Nome = finfo.Name
        umAnexo.Caminho = IO.Path.Combine(strPastaAfinal, System.Guid.NewGuid.ToString & finfo.Extension)
        ' CopyTo without overwrite throws if the target exists, and because the copy comes before
        ' the row insert, a failed insert leaves the copied file in place.
        finfo.CopyTo(umAnexo.Caminho)
        DAL.Reclamacoes.GetInstance.InserirAnexo(umAnexo)
    End Sub

    Public Shared Function ListaAbertas() As DataTable
        Return DAL.Reclamacoes.GetInstance.ListaAbertas
    End Function

    Public Shared Function ListaHistorico(ByVal DataInicio As Date, ByVal DataFim As Date) As DataTable
        Return DAL.Reclamacoes.GetInstance.ListaHistorico(DataInicio, DataFim)

    End Function

    Public Shared Sub Reabrir(ByVal umaReclamacao As Classes.Reclamacao)
        If umaReclamacao Is Nothing Then Throw New Exception("Reclamação inválida")
        DAL.Reclamacoes.GetInstance.Reabrir(umaReclamacao)
    End Sub

End Class
