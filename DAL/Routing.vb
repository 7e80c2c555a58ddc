''' <summary>
''' Writes parcel tracking events and postcode routing in batches, and reads the rows changed since
''' a given moment. Each batch runs in one transaction, so a failure leaves none of its rows
''' written. The routing batch stamps every row with one shared time, which the ListaAtualizacao
''' functions compare with DataAtualizacao &gt;= Data, so passing the moment of the last read
''' returns only later changes. The proof-of-delivery records are read in date order and removed in
''' batches by ID.
''' </summary>
Public Class Routing
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Routing

    Public Shared Function GetInstance() As Routing
        Return Instancia
    End Function

    Public Sub Inserir(Lista As List(Of TransportaObjectTracking))
        EmTransacao(Sub()
                        For Each t In Lista
                            Executar("INSERT INTO Transporta_Tracking (CartaPorte, Estado, Data, Observacoes) VALUES (@CartaPorte, @Estado, @Data, @Observacoes)", t)
                        Next
                    End Sub)
    End Sub

    ''' <summary>Adds or replaces each postcode's routing, stamped with the time of the change.</summary>
    Public Sub Inserir(Lista As List(Of TransportaRouting))
        ' Taken once before the loop so every row of the batch carries the same stamp, even if
        ' writing takes several seconds.
        Dim agora = Now
        EmTransacao(Sub()
                        For Each r In Lista
                            r.DataAtualizacao = agora
                            ' INSERT OR REPLACE removes a row that clashes with this one on the
                            ' table's key and writes this one instead.
                            Executar("INSERT OR REPLACE INTO Transporta_Routing (Pais, CodigoPostal, Agencia, Rota, DataAtualizacao) VALUES (@Pais, @CodigoPostal, @Agencia, @Rota, @DataAtualizacao)", r)
                        Next
                    End Sub)
    End Sub

    Public Function ListaAtualizacaoRouting(Data As Date) As List(Of TransportaRouting)
        Return ListaDe(Of TransportaRouting)("SELECT * FROM Transporta_Routing WHERE DataAtualizacao >= @Data ORDER BY Pais, CodigoPostal", "Data", Data)
    End Function

    Public Function ListaAtualizacaoEnvialiaAgencias(Data As Date) As List(Of EnvialiaAgencia)
        Return ListaDe(Of EnvialiaAgencia)("SELECT * FROM EnvialiaAgencias WHERE DataAtualizacao >= @Data ORDER BY Agencia", "Data", Data)
    End Function

    Public Function ListaAtualizacaoEnvialiaCodigosPostaisAgencias(Data As Date) As List(Of EnvialiaCodigoPostalAgencia)
        Return ListaDe(Of EnvialiaCodigoPostalAgencia)("SELECT * FROM EnvialiaCodigosPostaisAgencias WHERE DataAtualizacao >= @Data ORDER BY CodigoPostal, Agencia", "Data", Data)
    End Function

    Public Function getPODs() As List(Of TalnoNixPOD)
        Return ListaDe(Of TalnoNixPOD)("SELECT * FROM TalnoNixPODs ORDER BY Data")
    End Function

    Public Sub deletePods(IDs As List(Of Guid))
        ' dalBase expands the list into one parameter per ID, e.g. three IDs give IN
        ' (@IDs_0,@IDs_1,@IDs_2); an empty list gives IN (NULL), which deletes nothing.
        Executar("DELETE FROM TalnoNixPODs WHERE ID IN (@IDs)", "IDs", IDs)
    End Sub

End Class
