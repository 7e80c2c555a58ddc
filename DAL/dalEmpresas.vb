''' <summary>
''' Persists companies in the Empresas table through a single shared instance built on dalBase's
''' query helpers. It also reads a company's services flagged for follow-up from Empresa_Servicos.
''' The listings differ in filter and sort: all companies by code, and active ones by name.
''' </summary>
Public Class dalEmpresas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalEmpresas

    Public Shared Function GetInstance() As dalEmpresas
        Return Instancia
    End Function

    Public Sub Inserir(umEmpresa As clsEmpresas)
        Executar("INSERT INTO Empresas (Empresa, Nome, Ativo, Seguimento) VALUES (@Empresa, @Nome, @Ativo, @Seguimento)", umEmpresa)
    End Sub

    Public Sub Alterar(umEmpresa As clsEmpresas)
        Executar("UPDATE Empresas SET Nome = @Nome, Ativo = @Ativo, Seguimento = @Seguimento WHERE Empresa = @Empresa", umEmpresa)
    End Sub

    Public Sub Eliminar(Empresa As String)
        Executar("DELETE FROM Empresas WHERE Empresa = @Empresa", "Empresa", Empresa)
    End Sub

    Public Function Lista() As List(Of clsEmpresas)
        Return ListaDe(Of clsEmpresas)("SELECT * FROM Empresas ORDER BY Empresa")
    End Function

    Public Function ListaAtivas() As List(Of clsEmpresas)
        ' Ativo = 1 keeps only active companies, and unlike Lista the order is by Nome, not by
        ' code.
        Return ListaDe(Of clsEmpresas)("SELECT * FROM Empresas WHERE Ativo = 1 ORDER BY Nome")
    End Function

    ''' <summary>The active companies that have at least one active service.</summary>
    Public Function ListaEmpresasAtivas() As List(Of clsEmpresas)
        Return ListaDe(Of clsEmpresas)("SELECT e.* FROM Empresas e WHERE e.Ativo = 1 AND EXISTS (SELECT 1 FROM Servicos s WHERE s.Empresa = e.Empresa AND s.Ativo = 1) ORDER BY e.Nome")
    End Function

    Public Function Ficha(Empresa As String) As clsEmpresas
        Return FichaDe(Of clsEmpresas)("SELECT * FROM Empresas WHERE Empresa = @Empresa", "Empresa", Empresa)
    End Function

    Public Function getEmpresaServicosSeguimento(Empresa As String) As List(Of clsSimples)
        ' Servico is renamed Codigo so the rows fill clsSimples. Only the company's services with
        ' Seguimento = 1 are returned, ordered by service code.
        Return ListaDe(Of clsSimples)("SELECT Servico AS Codigo, Descricao FROM Empresa_Servicos WHERE Empresa = @Empresa AND Seguimento = 1 ORDER BY Servico", "Empresa", Empresa)
    End Function

End Class
