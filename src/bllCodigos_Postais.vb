' Business layer for postal codes that passes inserts, deletes, edits and lookups to the data
' layer instance returned by DAL.dalCodigos_Postais.GetInstance. Internal postal code lists are
' kept in shared fields, so every caller in the process sees the same lists. The Cach methods
' reload a list from the data layer when it is empty or when more than an hour has passed since
' the shared timestamp. The plain List methods always read fresh and overwrite the same field
' without touching the timestamp. GravarInternos writes through and empties two of the caches, so
' the next cached read reloads them.
Imports Classes

Public Class bllCodigos_Postais
    Inherits bllBase

    ''' <summary>
    ''' Reassigned from GetInstance at the start of each record method and shared by all callers, so
    ''' it holds whichever instance was fetched last.
    ''' </summary>
    Private Shared adp_aux As DAL.dalCodigos_Postais

    Private Shared CodigosPostaisInternos As List(Of CodigoPostalInterno) = Nothing
    Private Shared CodigosPostaisInternosSemRotaES As List(Of CodigoPostalInterno) = Nothing
    Private Shared CodigosPostaisInternosRotaES As List(Of CodigoPostalInterno) = Nothing
    Private Shared CodigosPostaisInternosGeralSede As List(Of CodigoPostalInterno) = Nothing
    Private Shared CodigosPostaisInternosTodos As List(Of CodigoPostalInterno) = Nothing
    ''' <summary>
    ''' One timestamp serves all four cached lists, and refreshing any one of them moves it forward
    ''' for the others. For example, if GeralSede is loaded at 10:00 and the default list at 10:50,
    ''' the timestamp is left at 10:50, so a GeralSede call at 11:30 still returns the 10:00 data
    ''' until 11:50.
    ''' </summary>
    Private Shared CodigosPostaisInternosUltimaAtualizacao As DateTime

    Public Shared Sub Inserir(umCodigo_Postal As clsCodigos_Postais)
        adp_aux = DAL.dalCodigos_Postais.GetInstance
        adp_aux.Inserir(umCodigo_Postal)
    End Sub

    ''' <summary>
    ''' The country, postal code and locality together pick out one record, the same key that Ficha
    ''' uses to read it.
    ''' </summary>
    Public Shared Sub Eliminar(Pais As String, Codigo_Postal As String, Localidade As String)
        adp_aux = DAL.dalCodigos_Postais.GetInstance
        adp_aux.Eliminar(Pais, Codigo_Postal, Localidade)
    End Sub

    Public Shared Sub Alterar(umCodigo_Postal As clsCodigos_Postais)
        adp_aux = DAL.dalCodigos_Postais.GetInstance
        adp_aux.Alterar(umCodigo_Postal)
    End Sub

    Public Shared Function Lista() As List(Of clsCodigos_Postais)
        adp_aux = DAL.dalCodigos_Postais.GetInstance
        Return adp_aux.Lista
    End Function

    Public Shared Function Ver_Codigos_Postais(Pais As String, Codigo_Postal As String) As Data.DataTable
        adp_aux = DAL.dalCodigos_Postais.GetInstance
        Return adp_aux.Ver_Codigos_Postais(Pais, Codigo_Postal)
    End Function

    Public Shared Function Ficha(Pais As String, Codigo_Postal As String, Localidade As String) As clsCodigos_Postais
        adp_aux = DAL.dalCodigos_Postais.GetInstance
        Return adp_aux.Ficha(Pais, Codigo_Postal, Localidade)
    End Function

    ''' <summary>
    ''' Clearing the fields makes the next ListaInternosCach and ListaInternosSemRotaESCach calls reload the saved codes. The RotaES
    ''' and GeralSede lists are not cleared and wait for the hour to pass.
    ''' </summary>
    Public Shared Sub GravarInternos(CodigosPostais As List(Of CodigoPostalInterno))
        DAL.dalCodigos_Postais.GetInstance.GravarInternos(CodigosPostais)
        CodigosPostaisInternos = Nothing
        CodigosPostaisInternosSemRotaES = Nothing
    End Sub

    Public Shared Function ListaInternos() As List(Of CodigoPostalInterno)
        ' Overwrites the cached field without setting the timestamp, so a later ListaInternosCach
        ' call returns this list until an hour has passed since the last timed refresh.
        CodigosPostaisInternos = DAL.dalCodigos_Postais.GetInstance.ListaInternos()
        Return CodigosPostaisInternos
    End Function

    Public Shared Function ListaInternosTodos() As List(Of CodigoPostalInterno)
        CodigosPostaisInternosTodos = DAL.dalCodigos_Postais.GetInstance.ListaInternosTodos()
        Return CodigosPostaisInternosTodos
    End Function

    Public Shared Function ListaInternosCach() As List(Of CodigoPostalInterno)
        ' Before the first load the timestamp is DateTime.MinValue, but the Nothing test already
        ' forces the first read.
        If CodigosPostaisInternos Is Nothing OrElse (Now) > CodigosPostaisInternosUltimaAtualizacao.AddHours(1) Then
            CodigosPostaisInternos = DAL.dalCodigos_Postais.GetInstance.ListaInternos()
            CodigosPostaisInternosUltimaAtualizacao = Now
        End If
        Return CodigosPostaisInternos
    End Function


    Public Shared Function ListaInternosSemRotaESCach() As List(Of CodigoPostalInterno)
        If CodigosPostaisInternosSemRotaES Is Nothing OrElse (Now) > CodigosPostaisInternosUltimaAtualizacao.AddHours(1) Then
            CodigosPostaisInternosSemRotaES = DAL.dalCodigos_Postais.GetInstance.ListaInternosSemRotaES()
            CodigosPostaisInternosUltimaAtualizacao = Now
        End If
        Return CodigosPostaisInternosSemRotaES
    End Function

    Public Shared Function ListaInternosSemRotaES() As List(Of CodigoPostalInterno)
        CodigosPostaisInternosSemRotaES = DAL.dalCodigos_Postais.GetInstance.ListaInternosSemRotaES()
        Return CodigosPostaisInternosSemRotaES
    End Function


    Public Shared Function ListaInternosCachRotaES() As List(Of CodigoPostalInterno)
        If CodigosPostaisInternosRotaES Is Nothing OrElse (Now) > CodigosPostaisInternosUltimaAtualizacao.AddHours(1) Then
            CodigosPostaisInternosRotaES = DAL.dalCodigos_Postais.GetInstance.ListaInternosRotaES()
            CodigosPostaisInternosUltimaAtualizacao = Now
        End If
        Return CodigosPostaisInternosRotaES
    End Function

    Public Shared Function ListaInternosCachGeralSede() As List(Of CodigoPostalInterno)
        If CodigosPostaisInternosGeralSede Is Nothing OrElse (Now) > CodigosPostaisInternosUltimaAtualizacao.AddHours(1) Then
            CodigosPostaisInternosGeralSede = DAL.dalCodigos_Postais.GetInstance.ListaInternosGeralSede()
            CodigosPostaisInternosUltimaAtualizacao = Now
        End If
        Return CodigosPostaisInternosGeralSede
    End Function

    Public Shared Function ListaInternosGeralSede() As List(Of CodigoPostalInterno)
        CodigosPostaisInternosGeralSede = DAL.dalCodigos_Postais.GetInstance.ListaInternosGeralSede()
        Return CodigosPostaisInternosGeralSede
    End Function

    Public Shared Function ListaLocalidade(Pais As String, CodigoPostal As String) As List(Of Classes.Localidade)
        ' Not cached: each call asks the data layer for the localities of one country and postal
        ' code.
        Return DAL.dalCodigos_Postais.GetInstance.ListaLocalidade(Pais, CodigoPostal)
    End Function


End Class
