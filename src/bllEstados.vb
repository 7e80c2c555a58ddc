Imports DAL
Imports Classes
''' <summary>
''' Tracking states. All members forward to dalEstados without checking their arguments.
''' </summary>
Public Class bllEstados

    Inherits bllBase

    Shared adp_aux As dalEstados

    Public Shared Sub Inserir(ByVal umEstado As clsEstados)

        adp_aux = dalEstados.GetInstance
        adp_aux.Inserir(umEstado)

    End Sub

    Public Shared Sub Eliminar(ByVal Estado As String)

        adp_aux = dalEstados.GetInstance
        adp_aux.Eliminar(Estado)

    End Sub

    Public Shared Sub Alterar(ByVal umEstado As clsEstados)

        adp_aux = dalEstados.GetInstance
        adp_aux.Alterar(umEstado)

    End Sub

    Public Shared Function Lista() As List(Of clsEstados)

        adp_aux = dalEstados.GetInstance

        Return adp_aux.Lista

    End Function

    ''' <summary>
    ''' ListaPDAs and ListaEstadosInternos each come from their own data-layer list rather than from
    ''' filtering Lista here.
    ''' </summary>
    Public Shared Function ListaPDAs() As List(Of clsEstados)

        adp_aux = dalEstados.GetInstance

        Return adp_aux.ListaPDAs

    End Function

    Public Shared Function Ficha(ByVal Estado As String) As clsEstados

        adp_aux = dalEstados.GetInstance

        Return adp_aux.Ficha(Estado)

    End Function

    ''' <summary>
    ''' Returns Incidencia items, not clsEstados, selected by the given TiposIncidencia.
    ''' </summary>
    Public Shared Function ListaIncidencias(ByVal Tipo As TiposIncidencia) As List(Of Incidencia)
        Return dalEstados.GetInstance.ListaIncidencias(Tipo)
    End Function

    Public Shared Function ListaEstadosInternos() As List(Of clsEstados)
        Return dalEstados.GetInstance.ListaEstadosInternos()
    End Function

End Class
