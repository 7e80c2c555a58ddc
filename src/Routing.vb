' Passes tracking and routing inserts, routing and agency update listings, and proof-of-delivery
' reads and deletes to the routing data layer, without changing any argument or result.
Imports DAL
Imports TransReports
Imports Classes
Public Class Routing
    Inherits bllBase

    ''' <summary>
    ''' Shared field that Inserir, getPODs and deletePods overwrite, so it only holds the last instance fetched.
    ''' </summary>
    Shared adp_aux As DAL.Routing

    ''' <summary>
    ''' Inserir is overloaded by list element type: tracking objects here and routing rows in the
    ''' next overload. Both go to same-named data-layer calls.
    ''' </summary>
    Public Shared Sub Inserir(ByVal Lista As List(Of Classes.TransportaObjectTracking))
        adp_aux = DAL.Routing.GetInstance
        adp_aux.Inserir(Lista)

    End Sub

    Public Shared Sub Inserir(ByVal Lista As List(Of Classes.TransportaRouting))
        adp_aux = DAL.Routing.GetInstance
        adp_aux.Inserir(Lista)
    End Sub

    Public Shared Function ListaAtualizacaoRouting(ByVal Data As Date) As List(Of Classes.TransportaRouting)
        Return DAL.Routing.GetInstance.ListaAtualizacaoRouting(Data)
    End Function

    Public Shared Function ListaAtualizacaoEnvialiaAgencias(ByVal Data As Date) As List(Of Classes.EnvialiaAgencia)
        Return DAL.Routing.GetInstance.ListaAtualizacaoEnvialiaAgencias(Data)
    End Function

    Public Shared Function ListaAtualizacaoEnvialiaCodigosPostaisAgencias(ByVal Data As Date) As List(Of Classes.EnvialiaCodigoPostalAgencia)
        Return DAL.Routing.GetInstance.ListaAtualizacaoEnvialiaCodigosPostaisAgencias(Data)
    End Function

    Public Shared Function getPODs() As List(Of TalnoNixPOD)
        adp_aux = DAL.Routing.GetInstance
        Return adp_aux.getPODs()
    End Function

    ''' <summary>
    ''' Hands the id list to the data layer's delete in one call. Nothing is checked here, so an
    ''' empty list is passed through as is.
    ''' </summary>
    Public Shared Sub deletePods(IDs As Generic.List(Of Guid))
        adp_aux = DAL.Routing.GetInstance
        adp_aux.deletePods(IDs)
    End Sub


End Class
