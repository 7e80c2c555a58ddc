''' <summary>
''' Describes an outgoing message: subject, body, sending operator, reply address, and lists of
''' recipients and copies.
''' </summary>
Public Class Email
    Public Property Assunto As String
    Public Property Texto As String
    Public Property Operador As String
    Public Property ReplyTo As String
    Public Property ToList As List(Of String)
    Public Property CCList As List(Of String)
End Class
