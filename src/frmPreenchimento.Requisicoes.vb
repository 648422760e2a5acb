' Holds the network and start-up routines of the filling form. RequestPUComex sends a web request
' and returns the reply as text, and unpacks zipped replies into strCaminhoXML. EnviaEmail sends
' mail and retries a limited number of times. cmdPreencher_Click takes its XML file from the same
' folder, and only after AbreXML accepts that file does it set the start and end flags and send
' the browser to a page. nTipoPreenchimento decides both which file is opened and which page is
' loaded.
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Drawing.Text

Partial Public Class frmPreenchimento
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cleared at the start of each fill in cmdPreencher_Click.
    ''' </summary>
    Friend WithEvents lblMensagem As System.Windows.Forms.Label
    ''' <summary>
    ''' Holds XML file names. The selected name is appended to strCaminhoXML to build the path that
    ''' is opened.
    ''' </summary>
    Friend WithEvents cboXml As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Switched on by PopUpPagina just before it navigates.
    ''' </summary>
    Friend WithEvents Timer3 As System.Windows.Forms.Timer

    ''' <summary>
    ''' Sends the token both as the JWTPCMX_USR cookie and as the Authorization header, and returns
    ''' the reply body as text. HTTP error statuses count as replies, so callers must inspect the
    ''' text. Any other error is logged through GravaXMLErro and FecharPrograma is called; if that
    ''' returns, the result is whatever strout holds, an empty string unless text had already been
    ''' read.
    ''' </summary>
    Private Function RequestPUComex(ByVal strMethod As String, ByVal strUrl As String, ByVal strToken As String, ByVal strXCSRF As String, ByVal strPerfil As String, ByVal strJson As String) As String
        Dim strout As String = ""
        Try
            Dim request As HttpWebRequest
            Dim response As HttpWebResponse
            request = CType(WebRequest.Create(strUrl), HttpWebRequest)
            request.Method = strMethod
            request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.9.2.3) Gecko/20100401 Firefox/3.6.3"
            request.ContentType = "application/json"
            request.Headers.Add("Cookie", "PERFIL=" & strPerfil & "; SESSION_TABS=0; JWTPCMX_USR=" & strToken)
            request.Headers.Add("Authorization", strToken) 'Token de Autenticacao
            request.Headers.Add("x-csrf-token", strXCSRF)
            ' HttpWebRequest.Timeout is in milliseconds and applies to GetRequestStream and
            ' GetResponse.
            request.Timeout = nTimeOutPucomex
            ' Only POST carries a body, so strJson is ignored for other methods. ContentLength
            ' counts UTF-8 bytes, not characters: "ação" has 4 characters but 6 bytes.
            If strMethod = "POST" Then
                Dim encoding As New UTF8Encoding()
                Dim postByteArray() As Byte = encoding.GetBytes(strJson)
                request.ContentLength = postByteArray.Length
                Dim postStream As Stream = request.GetRequestStream()
                postStream.Write(postByteArray, 0, postByteArray.Length)
                postStream.Close()
            End If
            response = CType(request.GetResponse(), HttpWebResponse)
            Dim strContentype As String = response.ContentType
            ' This is an exact string comparison. A zip reply is saved, unpacked and read back,
            ' and any other content type is read directly as UTF-8.
            If strContentype = "application/zip" Then
                Dim streamReceiveByte As Stream = response.GetResponseStream()
                ' The name is cNomeArqEstPropria upper-cased with ".XML" removed, so "di123.xml"
                ' becomes "DI123.zip".
                Dim strArquivoZip As String = strCaminhoXML & Replace(UCase(cNomeArqEstPropria), ".XML", "") & ".zip"
                Dim fsGravar As New FileStream(strArquivoZip, FileMode.Create)
                streamReceiveByte.CopyTo(fsGravar)
                fsGravar.Close()
                Try
                    If System.IO.File.Exists(strArquivoZip) Then
                        ' Opens the zip as a shell folder, so each entry is extracted straight
                        ' into strCaminhoXML under its own name.
                        Dim objZip As Shell32.Shell = New Shell32.Shell()
                        Dim sFolderTo As Shell32.Folder = objZip.NameSpace(strCaminhoXML)
                        Dim sFolderFrom As Shell32.Folder = objZip.NameSpace(strArquivoZip)
                        ' Para cada um dos itens no arquivo ZIP
                        For Each sFile As Object In sFolderFrom.Items()
                            Dim nome As String = strCaminhoXML & sFile.name
                            ' Descompacta.
                            ' A constante 20 equivale a (4 + 16), significando que a
                            ' caixa de diálogo de progresso não será exibida (4),
                            ' assim como ela substituirá silenciosamente o arquivo 
                            ' já existente (16) se for necessário.
                            sFolderTo.CopyHere(sFile, 20)
                            ' The DelayCampo(False) calls pace the steps, so the shell copy has
                            ' time to finish before the file is looked for.
                            DelayCampo(False)
                            ' An entry that has not appeared is skipped. Each file read overwrites
                            ' strout, so with several entries the result is the last one read.
                            If System.IO.File.Exists(nome) = True Then
                                Dim txtRetorno As StreamReader = New StreamReader(nome)
                                strout = txtRetorno.ReadToEnd
                                txtRetorno.Dispose()
                                DelayCampo(False)
                                System.IO.File.Delete(nome)
                                ' Waits until the delete shows on disk, so no extracted file is
                                ' left for the next entry or call.
                                While System.IO.File.Exists(nome) = True
                                    DelayCampo(False)
                                End While
                            End If
                        Next
                        ' The downloaded zip is removed the same way once all entries have been
                        ' read.
                        System.IO.File.Delete(strArquivoZip)
                        While System.IO.File.Exists(strArquivoZip) = True
                            DelayCampo(False)
                        End While
                    End If
                Catch ex As Exception
                    GravaXMLErro(ex.Message)
                    FecharPrograma()
                End Try
            Else
                Dim reader As StreamReader = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)
                strout = reader.ReadToEnd()
            End If
            response.Close()
        Catch ex As WebException
            ' ProtocolError means the server answered with an HTTP error status. ex.Response then
            ' holds that reply, and its body is returned as the result.
            If (ex.Status = WebExceptionStatus.ProtocolError) Then
                Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim reader As StreamReader = New StreamReader(response.GetResponseStream, System.Text.Encoding.UTF8)
                strout = reader.ReadToEnd()
                response.Close()
            Else
                GravaXMLErro(ex.Message)
                FecharPrograma()
            End If
        Catch ex As Exception
            GravaXMLErro(ex.Message)
            FecharPrograma()
        End Try
        Return strout
    End Function

    ''' <summary>
    ''' Builds an Email and passes it to EnviarEmail.Enviar, returning True only if that call
    ''' completes. A busy or unavailable mailbox leads to a 5-second wait and a resend. nTenta goes
    ''' 0, 1, 2, so the third such failure is reported and the loop ends with False. Errors are
    ''' shown in message boxes, not thrown.
    ''' </summary>
    Private Function EnviaEmail(ByVal EmailOrigem As String, ByVal EmailDestino As String, ByVal EmailCopia As String, ByVal EmailCopiaOculta As String, ByVal Assunto As String, ByVal bodyhtml As Boolean, ByVal Mensagem As String, ByVal Host As String, ByVal Usuario As String, ByVal Senha As String, ByVal ssl As Boolean, ByVal porta_host As Integer, Optional ByVal Anexos As String = Nothing) As Boolean
        Dim enviado As Boolean = False

        Dim nTenta As Integer = 0
        Do While True
            Try

                Dim lEmail As New Email
                With lEmail
                    .origem = EmailOrigem
                    .destino = EmailDestino
                    .copia = EmailCopia
                    .copiaOculta = EmailCopiaOculta
                    .assunto = Assunto
                    .bodyhtml = bodyhtml
                    .mensagem = Mensagem
                    .host = Host
                    .porta = porta_host
                    .usuario = Usuario
                    .senha = Senha
                    .ssl = ssl

                    ' AnexosEmail is left untouched when no attachment text is given.
                    If Not String.IsNullOrEmpty(Anexos) Then
                        .AnexosEmail = Anexos
                    End If
                End With

                Dim enviar As New EnviarEmail
                enviar.Enviar(lEmail)
                enviado = True

            Catch s_ex As System.Net.Mail.SmtpFailedRecipientsException
                ' SmtpFailedRecipientsException derives from the singular type, so it has to be
                ' caught first.
                FechaMsgFixa()
                ' Once two retries have been made, the error is reported once and the loop exits.
                If nTenta > 1 Then
                    MsgBox("Erro ao enviar Email - " & s_ex.Message & " - " & s_ex.Source, vbInformation)
                Else
                    ' Recipients are checked in order. Those with other codes are reported one by
                    ' one until the first busy or unavailable one, which ends the scan and resends
                    ' to everyone.
                    For r As Integer = 0 To s_ex.InnerExceptions.Length - 1
                        Dim status As System.Net.Mail.SmtpStatusCode = s_ex.InnerExceptions(r).StatusCode
                        If status = System.Net.Mail.SmtpStatusCode.MailboxBusy OrElse status = System.Net.Mail.SmtpStatusCode.MailboxUnavailable Then
                            Threading.Thread.Sleep(5000)
                            nTenta = nTenta + 1
                            Continue Do
                        Else
                            MsgBox("Erro ao enviar Email - " & s_ex.InnerExceptions(r).FailedRecipient, vbInformation)
                        End If
                    Next r
                End If
            Catch s_ex As System.Net.Mail.SmtpFailedRecipientException When nTenta <= 1 AndAlso (s_ex.StatusCode = System.Net.Mail.SmtpStatusCode.MailboxBusy OrElse s_ex.StatusCode = System.Net.Mail.SmtpStatusCode.MailboxUnavailable)
                ' A single failed recipient comes as this singular exception.
                FechaMsgFixa()
                ' Waits and counts the same way as the plural case. When nTenta reaches 2 the When
                ' filter fails and the error falls to the general handler.
                Threading.Thread.Sleep(5000)
                nTenta = nTenta + 1
                Continue Do
            Catch ex As Exception
                FechaMsgFixa()
                nTenta = 0
                ' The last frame of the exception's trace is the one nearest this handler.
                ' GetFileLineNumber gives 0 when no debug symbols are available.
                Dim st As New StackTrace(ex, True)
                'metodo com erro na ultima posição da matriz Frames
                Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
                'Numero da linha com erro
                Dim nLine As Integer = sf.GetFileLineNumber()
                MsgBox("Erro ao enviar Email - " & ex.Message & " - " & ex.Source & " LINHA: " & nLine, vbInformation)

            End Try
            ' Reached after success or any reported error; only the retry paths skip it through
            ' Continue Do.
            Exit Do
        Loop

        Return enviado

    End Function

    ''' <summary>
    ''' Resets the counters and flags and picks the XML file. If AbreXML accepts the file, the
    ''' handler marks the fill as started and navigates to the page for the current type.
    ''' </summary>
    Private Sub cmdPreencher_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPreencher.Click
        Me.lblMensagem.Text = ""
        If Me.Visible = False Then
            FechaMsgFixa()
        End If
        nContaAdicao = 0
        bPostBack = False
        ' Read again on every click. CBool needs the setting to be convertible text such as TRUE
        ' or FALSE.
        bDebug = CBool(LerINI("CONFIGURACAO", "DEBUG", "FALSE", ""))

        ' Type 1 in automatic mode needs no selection because its file is fixed as cNomeArqLI.
        ' Every other case requires a selected item.
        If nTipoPreenchimento = 1 And bModoAutomatico Then
        Else
            If Me.cboXml.SelectedIndex = -1 Then
                MsgBox("Selecione um arquivo XML na Lista.", vbInformation + vbOKOnly)
                Exit Sub
            End If
        End If

        Me.Cursor = Cursors.WaitCursor
        Dim strArquivoXML As String
        If bModoAutomatico And nTipoPreenchimento = 1 Then
            strArquivoXML = strCaminhoXML & cNomeArqLI
        Else
            strArquivoXML = strCaminhoXML & cboXml.SelectedItem.ToString
        End If

        If AbreXML(strArquivoXML) Then
            bInicoPreenchimento = True
            bFinalPreenchimento = False
            ' Types 3, 1 and 4 each open their own page, and any other type leaves the browser
            ' where it is. bModoEmix replaces cLinkSiscomex with a fixed host.
            Select Case nTipoPreenchimento
                Case 3
                    Me.WBrowser.Navigate((IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/RecuperarRascunhoMenu.do"))
                Case 1
                    Me.WBrowser.Navigate((IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_consultar_solicitacoes.do"))
                Case 4
                    Me.WBrowser.Navigate((IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/dsi-web/RecuperarRascunhoMenu.do"))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Stores the caption text, enables Timer3, then loads the XML query page on the same host
    ''' choice as cmdPreencher_Click.
    ''' </summary>
    Private Sub PopUpPagina(ByVal sender As System.Object, ByVal e As System.EventArgs)
        cTextoBotao = "Sa&lvar"
        Timer3.Enabled = True
        Me.WBrowser.Navigate((IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/ConsultarDiXml.do"))
    End Sub
End Class
