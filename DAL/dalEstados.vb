''' <summary>
''' Maintains the Estados table of status codes through a shared instance. Its listings are filtered
''' by the PDA, Interno or TipoIncidencia columns, and every listing is sorted by the Estado code.
''' </summary>
Public Class dalEstados
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalEstados

    Public Shared Function GetInstance() As dalEstados
        Return Instancia
    End Function

    Public Sub Inserir(umEstado As clsEstados)
        Executar("INSERT INTO Estados (Estado, Descricao, PDA, Interno, TipoIncidencia) VALUES (@Estado, @Descricao, @PDA, @Interno, @TipoIncidencia)", umEstado)
    End Sub

    Public Sub Eliminar(Estado As String)
        Executar("DELETE FROM Estados WHERE Estado = @Estado", "Estado", Estado)
    End Sub

    Public Sub Alterar(umEstado As clsEstados)
        Executar("UPDATE Estados SET Descricao = @Descricao, PDA = @PDA, Interno = @Interno, TipoIncidencia = @TipoIncidencia WHERE Estado = @Estado", umEstado)
    End Sub

    Public Function Lista() As List(Of clsEstados)
        Return ListaDe(Of clsEstados)("SELECT * FROM Estados ORDER BY Estado")
    End Function

    Public Function ListaPDAs() As List(Of clsEstados)
        ' Only statuses with PDA = 1 are returned.
        Return ListaDe(Of clsEstados)("SELECT * FROM Estados WHERE PDA = 1 ORDER BY Estado")
    End Function

    Public Function Ficha(Estado As String) As clsEstados
        Return FichaDe(Of clsEstados)("SELECT * FROM Estados WHERE Estado = @Estado", "Estado", Estado)
    End Function

    Public Function ListaIncidencias(Tipo As TiposIncidencia) As List(Of Incidencia)
        ' The TiposIncidencia value is bound as @Tipo and matched against TipoIncidencia. Only
        ' Estado and Descricao are selected, so those are the only fields filled in each
        ' Incidencia.
        Return ListaDe(Of Incidencia)("SELECT Estado, Descricao FROM Estados WHERE TipoIncidencia = @Tipo ORDER BY Estado", "Tipo", Tipo)
    End Function

    Public Function ListaEstadosInternos() As List(Of clsEstados)
        ' Interno = 1 keeps the statuses flagged as internal, the same pattern ListaPDAs uses with
        ' PDA.
        Return ListaDe(Of clsEstados)("SELECT * FROM Estados WHERE Interno = 1 ORDER BY Estado")
    End Function

End Class
