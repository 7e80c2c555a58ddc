''' <summary>
''' Maintains the Paises table through a shared instance and answers country questions from related
''' tables. These cover the service and zone pairs in Zonas_Paises, the countries a service reaches
''' with a zone of a given type, and the states in Paises_Estados. Country lists sort by Nome.
''' </summary>
Public Class dalPaises
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalPaises

    Public Shared Function GetInstance() As dalPaises
        Return Instancia
    End Function

    Public Sub Inserir(umPais As clsPaises)
        Executar("INSERT INTO Paises (Pais, Nome, UE) VALUES (@Pais, @Nome, @UE)", umPais)
    End Sub

    Public Sub Eliminar(Pais As String)
        Executar("DELETE FROM Paises WHERE Pais = @Pais", "Pais", Pais)
    End Sub

    Public Sub Alterar(umPais As clsPaises)
        Executar("UPDATE Paises SET Nome = @Nome, UE = @UE WHERE Pais = @Pais", umPais)
    End Sub

    Public Function Lista() As List(Of clsPaises)
        Return ListaDe(Of clsPaises)("SELECT * FROM Paises ORDER BY Nome")
    End Function

    Public Function ListaUE() As List(Of clsPaises)
        ' UE = 1 keeps only the countries flagged UE, still sorted by name.
        Return ListaDe(Of clsPaises)("SELECT * FROM Paises WHERE UE = 1 ORDER BY Nome")
    End Function

    Public Function Ficha(Pais As String) As clsPaises
        Return FichaDe(Of clsPaises)("SELECT * FROM Paises WHERE Pais = @Pais", "Pais", Pais)
    End Function

    ''' <summary>The services that have a zone for the country, with that zone.</summary>
    Public Function Servicos(Pais As String) As DataTable
        Return Tabela("SELECT DISTINCT Servico, Zona FROM Zonas_Paises WHERE Pais = @Pais ORDER BY Servico", "Pais", Pais)
    End Function

    ''' <summary>The countries that have, for the service, a zone of type Tipo.</summary>
    Public Function DisponiveisServico(Servico As String, Tipo As String) As List(Of clsPaises)
        ' EXISTS lists each country once even when several zones match. The join to Zonas is what
        ' lets the TipoZona filter apply.
        Return ListaDe(Of clsPaises)("SELECT * FROM Paises p WHERE EXISTS (SELECT 1 FROM Zonas_Paises zp JOIN Zonas z ON z.Zona = zp.Zona " &
            "WHERE zp.Servico = @Servico AND zp.Pais = p.Pais AND z.TipoZona = @Tipo) ORDER BY Nome", "Servico", Servico, "Tipo", Tipo)
    End Function

    Public Function Estados(Pais As String) As List(Of PaisEstado)
        Return ListaDe(Of PaisEstado)("SELECT * FROM Paises_Estados WHERE Pais = @Pais ORDER BY Nome", "Pais", Pais)
    End Function

    Public Function Estados() As List(Of PaisEstado)
        ' Without a country, the states come grouped by Pais, then sorted by name.
        Return ListaDe(Of PaisEstado)("SELECT * FROM Paises_Estados ORDER BY Pais, Nome")
    End Function

End Class
