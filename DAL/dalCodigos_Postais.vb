''' <summary>
''' Reads and writes two postcode tables: Codigos_Postais, which maps a country and postcode to
''' localities, and CodigosPostaisInternos, the internal network list of prefix and suffix rows with
''' a branch and flags. Every query goes through the dalBase helpers, and a single shared instance
''' is reached through GetInstance. The internal list is rewritten in one pass by GravarInternos. It
''' is read through one private filter method, which each public list method calls with its own
''' fixed condition on Ativo, RotaES or GeralSede.
''' </summary>
Public Class dalCodigos_Postais
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCodigos_Postais

    Public Shared Function GetInstance() As dalCodigos_Postais
        Return Instancia
    End Function

    ''' <summary>
    ''' Matches a single row on all three columns; used by Eliminar and Ficha.
    ''' </summary>
    Private Const Chave = "Pais = @Pais AND Codigo_Postal = @Codigo_Postal AND Localidade = @Localidade"

    Public Sub Inserir(umCodigo_Postal As clsCodigos_Postais)
        Executar("INSERT INTO Codigos_Postais (Pais, Codigo_Postal, Localidade) VALUES (@Pais, @Codigo_Postal, @Localidade)", umCodigo_Postal)
    End Sub

    Public Sub Eliminar(Pais As String, Codigo_Postal As String, Localidade As String)
        Executar("DELETE FROM Codigos_Postais WHERE " & Chave, "Pais", Pais, "Codigo_Postal", Codigo_Postal, "Localidade", Localidade)
    End Sub

    ''' <summary>Every column is part of the key: the row keyed by country and postcode takes the new locality.</summary>
    Public Sub Alterar(umCodigo_Postal As clsCodigos_Postais)
        Executar("UPDATE Codigos_Postais SET Localidade = @Localidade WHERE Pais = @Pais AND Codigo_Postal = @Codigo_Postal", umCodigo_Postal)
    End Sub

    Public Function Lista() As List(Of clsCodigos_Postais)
        Return ListaDe(Of clsCodigos_Postais)("SELECT * FROM Codigos_Postais ORDER BY Pais, Codigo_Postal, Localidade")
    End Function

    Public Function Ver_Codigos_Postais(Pais As String, Codigo_Postal As String) As DataTable
        Return Tabela("SELECT * FROM Codigos_Postais WHERE Pais = @Pais AND Codigo_Postal = @Codigo_Postal ORDER BY Localidade", "Pais", Pais, "Codigo_Postal", Codigo_Postal)
    End Function

    Public Function Ficha(Pais As String, Codigo_Postal As String, Localidade As String) As clsCodigos_Postais
        Return FichaDe(Of clsCodigos_Postais)("SELECT * FROM Codigos_Postais WHERE " & Chave, "Pais", Pais, "Codigo_Postal", Codigo_Postal, "Localidade", Localidade)
    End Function

    Public Function ListaLocalidade(Pais As String, CodigoPostal As String) As List(Of Localidade)
        ' The parameter named CodigoPostal is matched against the column Codigo_Postal.
        Return ListaDe(Of Localidade)("SELECT Localidade FROM Codigos_Postais WHERE Pais = @Pais AND Codigo_Postal = @CodigoPostal ORDER BY Localidade", "Pais", Pais, "CodigoPostal", CodigoPostal)
    End Function

    ''' <summary>Replaces the whole internal-network list.</summary>
    Public Sub GravarInternos(CodigosPostais As List(Of CodigoPostalInterno))
        ' Deletes every row and then inserts the given list, all within one EmTransacao call. An
        ' empty list leaves the table empty.
        EmTransacao(Sub()
                        Executar("DELETE FROM CodigosPostaisInternos")
                        For Each cp In CodigosPostais
                            Executar("INSERT INTO CodigosPostaisInternos (Prefixo, Sufixo, Filial, RotaES, GeralSede, Ativo) VALUES (@Prefixo, @Sufixo, @Filial, @RotaES, @GeralSede, @Ativo)", cp)
                        Next
                    End Sub)
    End Sub

    ''' <summary>
    ''' Filtro is inserted into the SQL text as it is. The callers below pass only fixed conditions.
    ''' </summary>
    Private Shared Function Internos(Filtro As String) As List(Of CodigoPostalInterno)
        Return ListaDe(Of CodigoPostalInterno)("SELECT * FROM CodigosPostaisInternos WHERE " & Filtro & " ORDER BY Prefixo, Sufixo")
    End Function

    Public Function ListaInternos() As List(Of CodigoPostalInterno)
        Return Internos("Ativo = 1")
    End Function

    Public Function ListaInternosTodos() As List(Of CodigoPostalInterno)
        ' "1 = 1" matches every row, inactive ones included.
        Return Internos("1 = 1")
    End Function

    Public Function ListaInternosSemRotaES() As List(Of CodigoPostalInterno)
        ' The flags are tested as 0 and 1. Here the result is active rows that are not on the ES
        ' route.
        Return Internos("Ativo = 1 AND RotaES = 0")
    End Function

    Public Function ListaInternosRotaES() As List(Of CodigoPostalInterno)
        Return Internos("Ativo = 1 AND RotaES = 1")
    End Function

    Public Function ListaInternosGeralSede() As List(Of CodigoPostalInterno)
        Return Internos("Ativo = 1 AND GeralSede = 1")
    End Function

End Class
