''' <summary>
''' Counts the meetings held on one day.
''' </summary>
Public Class DiaReunioes
    Public Property Dia As Date
    Public Property NReunioes As Integer
End Class
