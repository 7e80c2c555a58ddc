''' <summary>
''' Sales meetings (Reunioes) of a salesperson with an entity, and their type and method lists.
''' </summary>
Public Class Reunioes
    Inherits dalBase

    ''' <summary>
    ''' One shared instance, handed out by GetInstance; it keeps no state of its own, since every
    ''' call goes through the static helpers of dalBase.
    ''' </summary>
    Private Shared ReadOnly Instancia As New Reunioes

    Public Shared Function GetInstance() As Reunioes
        Return Instancia
    End Function

    Public Sub Gravar(umRegisto As Reuniao)
        ' A meeting without an ID gets a new Guid here, written back into the caller's object so
        ' it knows the key of the row just stored.
        If umRegisto.ID = Guid.Empty Then umRegisto.ID = Guid.NewGuid()
        ' ON CONFLICT on ID makes the same call insert a new meeting or overwrite every other
        ' column of an existing one.
        Executar("INSERT INTO Reunioes (ID, Entidade, Comercial, Data, Tipo, Metodo, Observacoes, Operador) " &
                 "VALUES (@ID, @Entidade, @Comercial, @Data, @Tipo, @Metodo, @Observacoes, @Operador) ON CONFLICT (ID) DO UPDATE SET Entidade = @Entidade, " &
                 "Comercial = @Comercial, Data = @Data, Tipo = @Tipo, Metodo = @Metodo, Observacoes = @Observacoes, Operador = @Operador", umRegisto)
    End Sub

    Public Sub Eliminar(Reuniao As Guid)
        Executar("DELETE FROM Reunioes WHERE ID = @Reuniao", "Reuniao", Reuniao)
    End Sub

    Public Function Ficha(Reuniao As Guid) As Reuniao
        Return FichaDe(Of Reuniao)("SELECT * FROM Reunioes WHERE ID = @Reuniao", "Reuniao", Reuniao)
    End Function

    Public Function TiposReuniao() As List(Of String)
        Return Textos("SELECT Tipo FROM ReunioesTipos ORDER BY Tipo")
    End Function

    Public Function MetodosReuniao() As List(Of String)
        Return Textos("SELECT Metodo FROM ReunioesMetodos ORDER BY Metodo")
    End Function

    ''' <summary>The days with meetings of the salesperson and how many on each.</summary>
    Public Function getComercialDiasReuniao(Comercial As Guid) As List(Of DiaReunioes)
        ' date(Data) cuts the stored "yyyy-MM-dd HH:mm:ss" text to its day, so meetings at 09:00
        ' and 15:30 on one day give a single row with NReunioes 2; ORDER BY 1 sorts by that day.
        Return ListaDe(Of DiaReunioes)("SELECT date(Data) AS Dia, COUNT(*) AS NReunioes FROM Reunioes WHERE Comercial = @Comercial GROUP BY date(Data) ORDER BY 1",
                                       "Comercial", Comercial)
    End Function

    Public Function getComercialDiaReunioes(Comercial As Guid, Dia As Date) As List(Of Reuniao)
        ' Both sides are cut to the day, so the time part of Dia does not matter; the meetings
        ' come back in time order.
        Return ListaDe(Of Reuniao)("SELECT * FROM Reunioes WHERE Comercial = @Comercial AND date(Data) = date(@Dia) ORDER BY Data", "Comercial", Comercial, "Dia", Dia)
    End Function

End Class
