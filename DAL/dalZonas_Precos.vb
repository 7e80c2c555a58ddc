''' <summary>
''' Stores weight-band prices in Zonas_Precos, keyed by service, zone, client, package type and
''' weight. Every keyed call uses '' in place of a null client, as with Zona_Preco_KG.
''' </summary>
Public Class dalZonas_Precos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZonas_Precos

    Public Shared Function GetInstance() As dalZonas_Precos
        Return Instancia
    End Function

    ''' <summary>
    ''' Peso is part of the key and matched exactly, so 2 and 2.5 are separate rows. Eliminar and
    ''' Ficha need the precise stored weight.
    ''' </summary>
    Private Const Chave = "Servico = @Servico AND Zona = @Zona AND Cliente = @Cliente AND Pacote = @Pacote AND Peso = @Peso"

    Public Sub Inserir(umZona_Preco As clsZonas_Precos)
        Executar("INSERT INTO Zonas_Precos (Servico, Zona, Cliente, Pacote, Peso, Preco) VALUES (@Servico, @Zona, IFNULL(@Cliente, ''), @Pacote, @Peso, @Preco)", umZona_Preco)
    End Sub

    Public Sub Eliminar(Servico As String, Zona As String, Cliente As String, Pacote As String, Peso As Decimal)
        Executar("DELETE FROM Zonas_Precos WHERE " & Chave, "Servico", Servico, "Zona", Zona, "Cliente", If(Cliente, ""), "Pacote", Pacote, "Peso", Peso)
    End Sub

    Public Sub Alterar(umZona_Preco As clsZonas_Precos)
        Executar("UPDATE Zonas_Precos SET Preco = @Preco WHERE " & Chave, "Cliente", If(umZona_Preco.Cliente, ""), umZona_Preco)
    End Sub

    Public Function Lista() As List(Of clsZonas_Precos)
        ' Peso is sorted last, so each service, zone, client and package's prices come in
        ' ascending Peso order.
        Return ListaDe(Of clsZonas_Precos)("SELECT * FROM Zonas_Precos ORDER BY Servico, Zona, Cliente, Pacote, Peso")
    End Function

    Public Function Ficha(Servico As String, Zona As String, Cliente As String, Pacote As String, Peso As Decimal) As clsZonas_Precos
        Return FichaDe(Of clsZonas_Precos)("SELECT * FROM Zonas_Precos WHERE " & Chave, "Servico", Servico, "Zona", Zona, "Cliente", If(Cliente, ""), "Pacote", Pacote, "Peso", Peso)
    End Function

End Class
