''' <summary>
''' Lista returns the holiday list straight from DAL.Feriados.GetInstance, without filtering.
''' </summary>
Public Class Feriados
    Inherits bllBase

    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.Feriado)
        Return DAL.Feriados.GetInstance.Lista
    End Function

End Class
