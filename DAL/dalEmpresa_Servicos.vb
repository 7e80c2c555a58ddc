''' <summary>
''' Reads and writes rows of Empresa_Servicos, the services linked to a company, through one shared
''' instance that hands parameterized SQL to the inherited Executar, ListaDe and FichaDe helpers. A
''' row is identified by the pair Empresa and Servico.
''' </summary>
Public Class dalEmpresa_Servicos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalEmpresa_Servicos

    Public Shared Function GetInstance() As dalEmpresa_Servicos
        Return Instancia
    End Function

    Public Sub Inserir(umEmpresa_Servico As clsEmpresa_Servicos)
        Executar("INSERT INTO Empresa_Servicos (Empresa, Servico, Descricao, Seguimento) VALUES (@Empresa, @Servico, @Descricao, @Seguimento)", umEmpresa_Servico)
    End Sub

    Public Sub Alterar(umEmpresa_Servico As clsEmpresa_Servicos)
        ' The Empresa and Servico pair is only matched here, never changed, so moving a row to
        ' another key needs a delete and a new insert.
        Executar("UPDATE Empresa_Servicos SET Descricao = @Descricao, Seguimento = @Seguimento WHERE Empresa = @Empresa AND Servico = @Servico", umEmpresa_Servico)
    End Sub

    Public Sub Eliminar(Empresa As String, Servico As String)
        Executar("DELETE FROM Empresa_Servicos WHERE Empresa = @Empresa AND Servico = @Servico", "Empresa", Empresa, "Servico", Servico)
    End Sub

    Public Function Lista(Empresa As String) As List(Of clsEmpresa_Servicos)
        ' The rows of the one company are sorted by Servico code.
        Return ListaDe(Of clsEmpresa_Servicos)("SELECT * FROM Empresa_Servicos WHERE Empresa = @Empresa ORDER BY Servico", "Empresa", Empresa)
    End Function

    Public Function Ficha(Empresa As String, Servico As String) As clsEmpresa_Servicos
        Return FichaDe(Of clsEmpresa_Servicos)("SELECT * FROM Empresa_Servicos WHERE Empresa = @Empresa AND Servico = @Servico", "Empresa", Empresa, "Servico", Servico)
    End Function

End Class
