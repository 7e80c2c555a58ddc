Namespace Logistica

    Public Class dalPosicoes_Logisticas
        Inherits DAL.dalBase

        ''' <summary>
        ''' The one shared instance, created with the type; GetInstance returns this same object to
        ''' every caller.
        ''' </summary>
        Private Shared ReadOnly Instancia As New dalPosicoes_Logisticas

        Public Shared Function GetInstance() As dalPosicoes_Logisticas
            Return Instancia
        End Function

        Public Sub Inserir(umPosicao_Logistica As Classes.Logistica.clsPosicao_Logistica)
            Executar("INSERT INTO Posicoes_Logisticas (Posicao_Logistica, Descricao) VALUES (@Posicao_Logistica, @Descricao)", umPosicao_Logistica)
        End Sub

        Public Sub Eliminar(Posicao_Logistica As String)
            Executar("DELETE FROM Posicoes_Logisticas WHERE Posicao_Logistica = @Posicao_Logistica", "Posicao_Logistica", Posicao_Logistica)
        End Sub

        Public Sub Alterar(umPosicao_Logistica As Classes.Logistica.clsPosicao_Logistica)
            ' Only Descricao changes. The row is found by the object's own Posicao_Logistica, so
            ' this method cannot change the key; changing a key takes Eliminar followed by
            ' Inserir.
            Executar("UPDATE Posicoes_Logisticas SET Descricao = @Descricao WHERE Posicao_Logistica = @Posicao_Logistica", umPosicao_Logistica)
        End Sub

        Public Function Lista() As List(Of Classes.Logistica.clsPosicao_Logistica)
            ' SELECT * leaves it to ListaDe to match columns to properties. Rows come back sorted
            ' by the position key.
            Return ListaDe(Of Classes.Logistica.clsPosicao_Logistica)("SELECT * FROM Posicoes_Logisticas ORDER BY Posicao_Logistica")
        End Function

        Public Function Ficha(Posicao_Logistica As String) As Classes.Logistica.clsPosicao_Logistica
            ' Finds one position by its key, passed as a name and value pair in the same way as
            ' Eliminar.
            Return FichaDe(Of Classes.Logistica.clsPosicao_Logistica)("SELECT * FROM Posicoes_Logisticas WHERE Posicao_Logistica = @Posicao_Logistica", "Posicao_Logistica", Posicao_Logistica)
        End Function

    End Class

End Namespace
