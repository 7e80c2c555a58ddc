''' <summary>
''' Meeting records are validated and saved through DAL.Reunioes. The class also exposes entity
''' lookups from DAL.Entidades, along with meeting type and method lists and per-salesperson day
''' queries. Gravar is the only write path that runs Validar, while Eliminar deletes by Guid
''' directly.
''' </summary>
Public Class Reunioes

    Public Shared Sub Validar(ByVal registo As Classes.Reuniao)
        Dim strMsg As String = ""
        ' A null record throws at once; otherwise a missing Entidade and a missing Comercial each
        ' add a line, and one Exception carries both.
        If registo Is Nothing Then
            Throw New Exception("Registo Inválido")
        End If
        If Not registo.Entidade.HasValue Then strMsg &= "Tem de especificar a entidade." & vbCrLf
        If Not registo.Comercial.HasValue Then strMsg &= "Tem de especificar o comercial." & vbCrLf


        If strMsg <> "" Then Throw New Exception(strMsg)

    End Sub

    Public Shared Sub Gravar(ByVal umRegisto As Classes.Reuniao)
        Validar(umRegisto)
        DAL.Reunioes.GetInstance.Gravar(umRegisto)
    End Sub

    Public Shared Sub Eliminar(ByVal Reuniao As Guid)
        DAL.Reunioes.GetInstance.Eliminar(Reuniao)
    End Sub
    Public Shared Function Ficha(ByVal Reuniao As Guid) As Classes.Reuniao
        Return DAL.Reunioes.GetInstance.Ficha(Reuniao)
    End Function

    ''' <summary>
    ''' This overload returns an Entidade from DAL.Entidades, so a Guid argument selects the meeting
    ''' Ficha above and a String argument selects this one.
    ''' </summary>
    Public Shared Function Ficha(ByVal Codigo As String) As Classes.Entidade
        Return DAL.Entidades.GetInstance.Ficha(Codigo)
    End Function

    Public Shared Function Lista(ByVal Tipo As Nullable(Of Classes.TiposEntidade)) As List(Of Classes.Entidade)

        Return DAL.Entidades.GetInstance.Lista(Tipo)

    End Function

    Public Shared Function TiposReuniao() As List(Of String)
        Return DAL.Reunioes.GetInstance.TiposReuniao
    End Function
    Public Shared Function MetodosReuniao() As List(Of String)
        Return DAL.Reunioes.GetInstance.MetodosReuniao
    End Function
    ''' <summary>
    ''' Returns DiaReunioes entries for one salesperson, and the method below takes the same Guid
    ''' plus a Date and returns the Reuniao records for that day.
    ''' </summary>
    Public Shared Function getComercialDiasReuniao(ByVal Comercial As Guid) As List(Of Classes.DiaReunioes)
        Return DAL.Reunioes.GetInstance.getComercialDiasReuniao(Comercial)

    End Function

    Public Shared Function getComercialDiaReunioes(ByVal Comercial As Guid, ByVal Dia As Date) As List(Of Classes.Reuniao)
        Return DAL.Reunioes.GetInstance.getComercialDiaReunioes(Comercial, Dia)
    End Function

End Class
