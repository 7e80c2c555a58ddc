''' <summary>
''' Sends an e-mail through System.Net.Mail.SmtpClient. Settings (environment variables):
''' TRANSPORTES_SMTP_HOST and TRANSPORTES_SMTP_PORT (server, default 127.0.0.1:25), TRANSPORTES_SMTP_FROM
''' (sender), and TRANSPORTES_SMTP_PASTA: when set, the message is written as an .eml file to that
''' folder instead of being sent. Blank or padded addresses in the lists are skipped or trimmed.
''' </summary>
Public Class Emails

    Public Shared Sub Enviar(umEmail As Classes.Email)
        Dim remetente = Environment.GetEnvironmentVariable("TRANSPORTES_SMTP_FROM")
        Using msg As New Net.Mail.MailMessage()
            msg.From = New Net.Mail.MailAddress(If(String.IsNullOrEmpty(remetente), "transportes@localhost", remetente))
            msg.Subject = umEmail.Assunto
            msg.Body = umEmail.Texto
            msg.IsBodyHtml = True
            msg.Headers.Add("X-Operador", umEmail.Operador)
            If Not String.IsNullOrWhiteSpace(umEmail.ReplyTo) Then msg.ReplyToList.Add(umEmail.ReplyTo.Trim())
            For Each endereco In If(umEmail.ToList, New List(Of String)).Where(Function(e) Not String.IsNullOrWhiteSpace(e))
                msg.To.Add(endereco.Trim())
            Next
            For Each endereco In If(umEmail.CCList, New List(Of String)).Where(Function(e) Not String.IsNullOrWhiteSpace(e))
                msg.CC.Add(endereco.Trim())
            Next
            Dim porta = Environment.GetEnvironmentVariable("TRANSPORTES_SMTP_PORT")
            Using cliente As New Net.Mail.SmtpClient(If(Environment.GetEnvironmentVariable("TRANSPORTES_SMTP_HOST"), "127.0.0.1"), If(String.IsNullOrEmpty(porta), 25, CInt(porta)))
                Dim pasta = Environment.GetEnvironmentVariable("TRANSPORTES_SMTP_PASTA")
                If Not String.IsNullOrEmpty(pasta) Then
                    IO.Directory.CreateDirectory(pasta)
                    cliente.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
                    cliente.PickupDirectoryLocation = pasta
                End If
                cliente.Send(msg)
            End Using
        End Using
    End Sub

End Class
