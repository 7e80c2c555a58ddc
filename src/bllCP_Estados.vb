' Forwards tracking-state operations for a Carta_Porte and Serie pair to the dalCP_Estados data
' layer and adds no logic of its own. Every method gets the data object from GetInstance before
' using it, so the methods can be called in any order. Besides insert, delete, update, list and
' single-record lookup, it offers two Tracking overloads, a query of states still to notify for a
' client, and a call that records notifications by Long identifiers.
Imports DAL
Imports Classes
Public Class bllCP_Estados
    Inherits bllBase
    ''' <summary>
    ''' Shared by all callers and overwritten at the start of each method, so it holds only the last
    ''' instance obtained and nothing reads a stale value.
    ''' </summary>
    Shared adp_aux As dalCP_Estados

    Public Shared Sub Inserir(ByVal umCP_Estado As clsCP_Estados)
        adp_aux = dalCP_Estados.GetInstance
        adp_aux.Inserir(umCP_Estado)
    End Sub

    Public Shared Sub Eliminar(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Estado As String, ByVal data As Date, ByVal Operador As String)
        adp_aux = dalCP_Estados.GetInstance
        adp_aux.Eliminar(Carta_Porte, Serie, Estado, data, Operador)
    End Sub

    Public Shared Sub Alterar(ByVal umCP_Estado As clsCP_Estados)
        adp_aux = dalCP_Estados.GetInstance
        adp_aux.Alterar(umCP_Estado)
    End Sub

    Public Shared Function Lista(ByVal Carta_Porte As Integer, ByVal Serie As String) As List(Of clsCP_Estados)
        adp_aux = dalCP_Estados.GetInstance
        Return adp_aux.Lista(Carta_Porte, Serie)
    End Function

    ''' <summary>
    ''' The overloads differ by key: this one takes Carta_Porte as Integer with Serie and Validacao,
    ''' and the next takes Carta_Porte as String with Cliente.
    ''' </summary>
    Public Shared Function Tracking(ByVal Carta_Porte As Integer, ByVal Serie As String, Validacao As String) As List(Of clsCP_Estados)
        adp_aux = dalCP_Estados.GetInstance
        Return adp_aux.Tracking(Carta_Porte, Serie, Validacao)
    End Function

    Public Shared Function Tracking(ByVal Carta_Porte As String, ByVal Cliente As String) As List(Of clsCP_Estados)
        adp_aux = dalCP_Estados.GetInstance
        Return adp_aux.Tracking(Carta_Porte, Cliente)
    End Function

    Public Shared Function Ficha(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Estado As String, ByVal data As Date) As clsCP_Estados
        adp_aux = dalCP_Estados.GetInstance
        Return adp_aux.Ficha(Carta_Porte, Serie, Estado, data)
    End Function

    Public Shared Function ListaPorNotificar(Cliente As String) As List(Of NotificacaoEstado)
        adp_aux = dalCP_Estados.GetInstance
        Return adp_aux.ListaPorNotificar(Cliente)
    End Function

    ''' <summary>
    ''' The whole list of identifiers goes to the data layer in a single call.
    ''' </summary>
    Public Shared Sub RegistarNotificacao(Estados As List(Of Long))
        adp_aux = dalCP_Estados.GetInstance
        adp_aux.RegistarNotificacao(Estados)
    End Sub

    Public Shared Function Ver_Estados_ID(ByVal ID As String) As DataTable
        Return dalCP_Estados.GetInstance.Ver_Estados_ID(ID)
    End Function

End Class
