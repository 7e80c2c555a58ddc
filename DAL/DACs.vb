''' <summary>
''' Shared instance over the DAC table: getDACs reads every row in ascending Data order, and
''' deleteDACs removes the rows whose IDs are given.
''' </summary>
Public Class DACs
    Inherits dalBase

    Private Shared ReadOnly Instancia As New DACs

    Public Shared Function GetInstance() As DACs
        Return Instancia
    End Function

    Public Function getDACs() As List(Of TalnoNixDAC)
        Return ListaDe(Of TalnoNixDAC)("SELECT * FROM TalnoNixDACs ORDER BY Data")
    End Function

    Public Sub deleteDACs(IDs As List(Of Guid))
        Executar("DELETE FROM TalnoNixDACs WHERE ID IN (@IDs)", "IDs", IDs)
    End Sub

End Class
