''' <summary>
''' One pickup day's time window from DataInicial to DataFinal, with an optional second window.
''' </summary>
Public Class DiaRecolha
    Public Property Dia As eDiasRecolha
    Public Property DataInicial As Date
    Public Property DataFinal As Date
    Public Property DataInicial2 As Date?
    Public Property DataFinal2 As Date?
End Class
