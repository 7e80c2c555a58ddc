''' <summary>
''' Identifies one salesperson by Guid, with a display name.
''' </summary>
Public Class Comercial
    Public Property ID As Guid
    Public Property Nome As String
End Class
