' Forwards series records keyed by the Serie string to dalSeries for insert, delete, update, full
' listing and single lookup, with no checks of its own.
Imports DAL
Imports Classes
Public Class bllSeries

    Inherits bllBase

    ''' <summary>
    ''' Shared by all callers and reset from GetInstance in each method, so no separate
    ''' initialisation step is needed.
    ''' </summary>
    Shared adp_aux As dalSeries

    Public Shared Sub Inserir(ByVal umSerie As clsSeries)

        adp_aux = dalSeries.GetInstance
        adp_aux.Inserir(umSerie)

    End Sub

    Public Shared Sub Eliminar(ByVal Serie As String)

        adp_aux = dalSeries.GetInstance
        adp_aux.Eliminar(Serie)

    End Sub

    Public Shared Sub Alterar(ByVal umSerie As clsSeries)

        adp_aux = dalSeries.GetInstance
        adp_aux.Alterar(umSerie)

    End Sub

    Public Shared Function Lista() As List(Of clsSeries)

        adp_aux = dalSeries.GetInstance

        Return adp_aux.Lista

    End Function

    Public Shared Function Ficha(ByVal Serie As String) As clsSeries

        adp_aux = dalSeries.GetInstance

        Return adp_aux.Ficha(Serie)

    End Function

End Class
