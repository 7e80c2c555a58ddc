''' <summary>
''' A client's copy of a term or alert, by version and type, with the text, a confirmation value
''' held as a string, and the date.
''' </summary>
Public Class UtilizadorTermoEAlerta
    Public Property Cliente As String
    Public Property Nome As String
    Public Property Versao As String
    Public Property Tipo As String
    Public Property Texto As String
    Public Property Confirmado As String
    Public Property Data As Date?
End Class
