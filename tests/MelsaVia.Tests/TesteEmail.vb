''' <summary>
''' Sends an Email built by NovoEmail through EnviarEmail to a ServidorSMTP on a free loopback port,
''' then checks what the server recorded. One test checks the sender, all three kinds of recipient
''' and the two attachments. The other checks that a refused RCPT reaches the caller as an
''' SmtpException.
''' </summary>
Public Class TesteEmail
    Private Function NovoEmail(ByVal nPorta As Integer) As Email
        Return New Email With {.origem = "melsavia@exemplo.com.br", .destino = "para@exemplo.com.br", .copia = "copia@exemplo.com.br",
            .copiaOculta = "oculta@exemplo.com.br", .assunto = "Retorno da DI 0001", .mensagem = "Arquivos em anexo.",
            .host = "127.0.0.1", .porta = nPorta, .usuario = "", .senha = ""}
    End Function

    <Fact>
    Public Sub EnviarMandaParaTodosOsDestinosComOsAnexosDaLista()
        Dim strPasta As String = NovaPasta()
        File.WriteAllText(Path.Combine(strPasta, "RET_1.XML"), "<RETORNO/>")
        File.WriteAllText(Path.Combine(strPasta, "ERRO.XML"), "<ERROS/>")
        Using servidor As New ServidorSMTP()
            Dim lEmail As Email = NovoEmail(servidor.Porta)
            ' The list has a blank entry between its separators; the later count of two
            ' octet-stream parts expects that entry to add no attachment.
            lEmail.AnexosEmail = Path.Combine(strPasta, "RET_1.XML") & "; ;" & Path.Combine(strPasta, "ERRO.XML")

            Dim enviar As New EnviarEmail
            enviar.Enviar(lEmail)
            servidor.Esperar()

            Assert.Contains("MAIL FROM:<melsavia@exemplo.com.br>", servidor.Comandos)
            ' Sorted, so recipient order does not matter; the cc and bcc addresses must appear as
            ' RCPT commands just like the main one.
            Assert.Equal({"RCPT TO:<copia@exemplo.com.br>", "RCPT TO:<oculta@exemplo.com.br>", "RCPT TO:<para@exemplo.com.br>"},
                         servidor.Comandos.Where(Function(c) c.StartsWith("RCPT")).OrderBy(Function(c) c).ToArray())
            Assert.Contains("Subject: Retorno da DI 0001", servidor.Mensagem)
            Assert.Contains("RET_1.XML", servidor.Mensagem)
            Assert.Contains("ERRO.XML", servidor.Mensagem)
            ' Splitting on the content type gives one piece more than its occurrences: two
            ' attachments give three pieces.
            Assert.Equal(2, servidor.Mensagem.Split({"application/octet-stream"}, StringSplitOptions.None).Length - 1)
        End Using
    End Sub

    <Fact>
    Public Sub UmDestinoRecusadoChegaAQuemChamaComoExcecao()
        Using servidor As New ServidorSMTP("550 5.1.1 caixa inexistente")
            Dim enviar As New EnviarEmail
            ' ThrowsAny also passes for subclasses of SmtpException.
            Assert.ThrowsAny(Of Net.Mail.SmtpException)(Sub() enviar.Enviar(NovoEmail(servidor.Porta)))
        End Using
    End Sub
End Class
