''' <summary>
''' Maintains the Regras_Iva table through a shared instance, where each rule has a Codigo, a
''' description and a Taxa rate.
''' </summary>
Public Class dalRegras_Iva
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalRegras_Iva

    Public Shared Function GetInstance() As dalRegras_Iva
        Return Instancia
    End Function

    Public Sub Inserir(umRegra_Iva As clsRegras_Iva)
        Executar("INSERT INTO Regras_Iva (Codigo, Descricao, Taxa) VALUES (@Codigo, @Descricao, @Taxa)", umRegra_Iva)
    End Sub

    Public Sub Eliminar(Codigo As Char)
        ' The code is a Char, so each rule key is one character, matched exactly by deletes and
        ' lookups.
        Executar("DELETE FROM Regras_Iva WHERE Codigo = @Codigo", "Codigo", Codigo)
    End Sub

    Public Sub Alterar(umRegra_Iva As clsRegras_Iva)
        Executar("UPDATE Regras_Iva SET Descricao = @Descricao, Taxa = @Taxa WHERE Codigo = @Codigo", umRegra_Iva)
    End Sub

    Public Function Lista() As List(Of clsRegras_Iva)
        Return ListaDe(Of clsRegras_Iva)("SELECT * FROM Regras_Iva ORDER BY Codigo")
    End Function

    Public Function Ficha(Codigo As Char) As clsRegras_Iva
        Return FichaDe(Of clsRegras_Iva)("SELECT * FROM Regras_Iva WHERE Codigo = @Codigo", "Codigo", Codigo)
    End Function

End Class
