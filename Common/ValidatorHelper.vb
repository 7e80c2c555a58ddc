''' <summary>
''' E-mail address checks used by the BLL.
''' </summary>
Public Class ValidatorHelper

    ''' <summary>Throws when the address is not a valid e-mail address.</summary>
    Public Shared Sub Email(email As String)
        If Not EmailValido(email) Then Throw New Exception($"O email '{email}' não é válido.")
    End Sub

    ''' <summary>The address with surrounding blanks and the separators' padding removed.</summary>
    Public Shared Function EmailCleanInput(email As String) As String
        If email Is Nothing Then Return Nothing
        Return String.Join(";", email.Split(";"c).Select(Function(e) e.Trim())).Trim()
    End Function

    ''' <summary>True when every ";"-separated address is valid.</summary>
    Public Shared Function EmailsValid(emails As String) As Boolean
        If String.IsNullOrWhiteSpace(emails) Then Return False
        Return emails.Split(";"c).All(Function(e) EmailValido(e.Trim()))
    End Function

    Private Shared Function EmailValido(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) OrElse email.Trim() <> email Then Return False
        Dim endereco As Net.Mail.MailAddress = Nothing
        Return Net.Mail.MailAddress.TryCreate(email, endereco) AndAlso endereco.Address = email AndAlso endereco.Host.Contains("."c)
    End Function

End Class
