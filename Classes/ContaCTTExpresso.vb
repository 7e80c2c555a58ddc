''' <summary>
''' Holds the identifiers of one outside shipping account; the authentication and user IDs are
''' nullable, so they may be absent.
''' </summary>
Public Class ContaCTTExpresso
    Public Property Conta As String
    Public Property AuthenticationID As Guid?
    Public Property ClientId As String
    Public Property ContractId As String
    Public Property UserID As Integer?
End Class
