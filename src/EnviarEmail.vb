' Builds a high-priority mail message from an Email object and sends it through an SMTP server
' configured from the same object. Sender, recipient, optional CC/BCC, subject and body (HTML or
' plain, ISO-8859-1) and any attachment paths are set on the message first. Then a client with the
' object's host, port, SSL flag, a 15-second timeout and optional credentials sends it. Both
' objects are disposed by Using blocks, and every exception is rethrown to the caller.
Imports System.Net.Mail
Imports System.Text

Public Class EnviarEmail
    Public Sub Enviar(_email As Email)
        Try
            Using mensagemEmail As New System.Net.Mail.MailMessage
                mensagemEmail.From = New System.Net.Mail.MailAddress(_email.origem)
                mensagemEmail.To.Add(_email.destino)
                ' CC and BCC are added only when non-blank after trimming; a Nothing value here
                ' throws on Trim instead of being skipped.
                If _email.copia.Trim <> "" Then mensagemEmail.CC.Add(_email.copia)
                If _email.copiaOculta.Trim <> "" Then mensagemEmail.Bcc.Add(_email.copiaOculta)
                mensagemEmail.Priority = MailPriority.High
                mensagemEmail.IsBodyHtml = _email.bodyhtml
                mensagemEmail.Subject = _email.assunto
                mensagemEmail.Body = _email.mensagem
                mensagemEmail.SubjectEncoding = Encoding.GetEncoding("ISO-8859-1")
                mensagemEmail.BodyEncoding = Encoding.GetEncoding("ISO-8859-1")
                If Not String.IsNullOrEmpty(_email.AnexosEmail) Then
                    Dim arrFile() As String
                    ' For example, "a.pdf; ;b.xml" splits into three entries; the blank middle one
                    ' is skipped, and each other path is attached as generic binary content.
                    arrFile = _email.AnexosEmail.Split(";"c)

                    For i As Integer = 0 To arrFile.Length - 1
                        If Not String.IsNullOrEmpty(arrFile(i).Trim) Then
                            Dim anexo As New System.Net.Mail.Attachment(arrFile(i).Trim, "application/octet-stream")
                            mensagemEmail.Attachments.Add(anexo)
                        End If
                    Next
                End If
                Using smtp As New SmtpClient
                    smtp.Host = _email.host
                    smtp.DeliveryMethod = SmtpDeliveryMethod.Network
                    smtp.EnableSsl = _email.ssl
                    smtp.Port = _email.porta
                    smtp.Timeout = 15000
                    smtp.UseDefaultCredentials = False
                    ' Default credentials are off, so without a user name the message is sent with
                    ' no authentication.
                    If _email.usuario.Trim <> "" Then smtp.Credentials = New System.Net.NetworkCredential(_email.usuario, _email.senha)
                    smtp.Send(mensagemEmail)
                End Using
            End Using
        Catch ex As SmtpFailedRecipientsException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
