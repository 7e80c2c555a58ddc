Public Class Picagens
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Picagens

    Public Shared Function GetInstance() As Picagens
        Return Instancia
    End Function

    ''' <summary>Stores each scan on its own; a scan the table refuses (no barcode, or the same barcode at the same time) comes back as an error.</summary>
    Public Function Inserir(Lista As List(Of Picagem)) As List(Of ErroPicagem)
        Dim erros As New List(Of ErroPicagem)
        For Each p In Lista
            Try
                Executar("INSERT INTO Picagens (BarCode, Data, Sessao, CartaPorte, Operador) VALUES (@BarCode, @Data, @Sessao, @CartaPorte, @Operador)", p)
            Catch ex As Microsoft.Data.Sqlite.SqliteException
                erros.Add(New ErroPicagem With {.BarCode = p.BarCode, .Erro = ex.Message})
            End Try
        Next
        Return erros
    End Function

    ''' <summary>The barcodes of the list that were scanned between the two dates.</summary>
    Public Function VerificarBarCodePicagem(Lista As List(Of String), DataInicio As Date, DataFim As Date) As List(Of String)
        Return Textos("SELECT DISTINCT BarCode FROM Picagens WHERE BarCode IN (@Lista) AND Data >= @DataInicio AND Data <= @DataFim ORDER BY BarCode",
                      "Lista", Lista, "DataInicio", DataInicio, "DataFim", DataFim)
    End Function

End Class
