''' <summary>
''' Maps countries to zones per service and client in Zonas_Paises. A null client is stored and
''' matched as '', so the three-column key can always be compared.
''' </summary>
Public Class dalZonas_Paises
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZonas_Paises

    Public Shared Function GetInstance() As dalZonas_Paises
        Return Instancia
    End Function

    Private Const Chave = "Servico = @Servico AND Pais = @Pais AND Cliente = @Cliente"

    Public Sub Inserir(umZona_Pais As clsZonas_Paises)
        ' IFNULL keeps Cliente non-null so the Chave equality can find this row later.
        Executar("INSERT INTO Zonas_Paises (Servico, Pais, Cliente, Zona) VALUES (@Servico, @Pais, IFNULL(@Cliente, ''), @Zona)", umZona_Pais)
    End Sub

    Public Sub Eliminar(Servico As String, Pais As String, Cliente As String)
        Executar("DELETE FROM Zonas_Paises WHERE " & Chave, "Servico", Servico, "Pais", Pais, "Cliente", If(Cliente, ""))
    End Sub

    Public Sub Alterar(umZona_Pais As clsZonas_Paises)
        ' Only Zona changes. The explicit Cliente pair gives '' for a null client, as Inserir
        ' does.
        Executar("UPDATE Zonas_Paises SET Zona = @Zona WHERE " & Chave, "Cliente", If(umZona_Pais.Cliente, ""), umZona_Pais)
    End Sub

    Public Function Lista() As List(Of clsZonas_Paises)
        Return ListaDe(Of clsZonas_Paises)("SELECT * FROM Zonas_Paises ORDER BY Servico, Pais, Cliente")
    End Function

    Public Function Ficha(Servico As String, Pais As String, Cliente As String) As clsZonas_Paises
        Return FichaDe(Of clsZonas_Paises)("SELECT * FROM Zonas_Paises WHERE " & Chave, "Servico", Servico, "Pais", Pais, "Cliente", If(Cliente, ""))
    End Function

End Class
