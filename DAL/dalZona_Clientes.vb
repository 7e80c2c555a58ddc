''' <summary>
''' Records which zone a client falls in for each service, one Zona_Clientes row per service and
''' client, through the dalBase helpers and one shared instance.
''' </summary>
Public Class dalZona_Clientes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZona_Clientes

    Public Shared Function GetInstance() As dalZona_Clientes
        Return Instancia
    End Function

    Public Sub Inserir(umZona_Cliente As clsZona_Clientes)
        Executar("INSERT INTO Zona_Clientes (Servico, Cliente, Zona) VALUES (@Servico, @Cliente, @Zona)", umZona_Cliente)
    End Sub

    ''' <summary>The caller passes no key, so every client-zone link is removed.</summary>
    Public Sub Eliminar()
        Executar("DELETE FROM Zona_Clientes")
    End Sub

    Public Sub Alterar(umZona_Cliente As clsZona_Clientes)
        ' Servico and Cliente pick the row; only Zona changes.
        Executar("UPDATE Zona_Clientes SET Zona = @Zona WHERE Servico = @Servico AND Cliente = @Cliente", umZona_Cliente)
    End Sub

    Public Function Lista() As List(Of clsZona_Clientes)
        ' Sorted by the same key that Ficha uses to choose its single row.
        Return ListaDe(Of clsZona_Clientes)("SELECT * FROM Zona_Clientes ORDER BY Servico, Cliente")
    End Function

    ''' <summary>The caller passes no key: the first link in key order.</summary>
    Public Function Ficha() As clsZona_Clientes
        Return FichaDe(Of clsZona_Clientes)("SELECT * FROM Zona_Clientes ORDER BY Servico, Cliente LIMIT 1")
    End Function

End Class
