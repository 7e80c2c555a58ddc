''' <summary>
''' Shared single instance that lists every Feriados row as a Feriado, in date order by Data.
''' </summary>
Public Class Feriados
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Feriados

    Public Shared Function GetInstance() As Feriados
        Return Instancia
    End Function

    Public Function Lista() As List(Of Feriado)
        Return ListaDe(Of Feriado)("SELECT * FROM Feriados ORDER BY Data")
    End Function

End Class
