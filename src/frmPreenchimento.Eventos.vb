' Event handlers that drive a hosted browser through a web workflow and answer the native dialogs
' it opens. Two WebBrowser controls report navigation, status and progress to the status bar.
' Timers poll for page alerts, upload, download/save-as and script-error dialogs by their
' Portuguese or English titles, and act on them through Win32 window messages. Timer1, Timer2 and
' Timer3 switch themselves off on each tick and switch back on while their dialog is not yet
' found, so they act as retry loops. Shared state decides which alert text is accepted, which
' button is clicked, where files are saved and which fill step runs next. Browser screenshots can
' be turned into one-page PDFs.
Imports System.IO
Imports System.Text
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing

Partial Public Class frmPreenchimento
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtLocalXml As System.Windows.Forms.TextBox
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    ''' <summary>
    ''' Timer1 handles page alerts and Timer2 the upload dialog; each disables itself on a tick and
    ''' re-arms only while its dialog is absent.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents WBEmix As System.Windows.Forms.WebBrowser

    Dim bBaixaPDF As Boolean
    ''' <summary>
    ''' Cleared at every Timer1 tick and set only when the alert just clicked was the invalid-LI
    ''' message.
    ''' </summary>
    Dim bTeveMsg As Boolean
    ''' <summary>
    ''' Receives the browser's page HTML just before the edit element is clicked after a type-9
    ''' download.
    ''' </summary>
    Dim strGetHtml As String

    ''' <summary>
    ''' During a fill run, reaching the delete endpoint builds the expected success text and OK
    ''' caption from the process id read through LerXML, then arms Timer1 so the resulting alert is
    ''' matched and dismissed.
    ''' </summary>
    Private Sub WBrowser_Navigated(sender As Object, e As WebBrowserNavigatedEventArgs) Handles WBrowser.Navigated
        lblStatus.Text = e.Url.ToString()

        If bInicoPreenchimento Then
            Select Case e.Url.LocalPath
                Case "/importacaoweb-7/ExcluirDI.do"
                    Dim strNrSolic As String
                    strNrSolic = LerXML("ID_PROCESSO", "", 0, "", "", 0)
                    strNrSolic = TrataProcesso(strNrSolic)
                    ' Example: if TrataProcesso yields 123, the expected alert becomes
                    ' "SOLICITAÇÃO 123 EXCLUÍDA COM SUCESSO!", which Timer1 compares with the
                    ' upper-cased dialog text.
                    cTextoMsgbox = "SOLICITAÇÃO " & strNrSolic & " EXCLUÍDA COM SUCESSO!"
                    cTextoBotao = "OK"
                    DelayCampo(False)
                    Timer1.Enabled = True
                    DelayCampo(True)
                Case Else

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Same preparation as WBrowser_Navigated, but run when the navigation starts instead of after
    ''' it completes.
    ''' </summary>
    Private Sub WBrowser_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WBrowser.Navigating
        lblStatus.Text = e.Url.ToString

        If bInicoPreenchimento Then
            Select Case e.Url.LocalPath
                Case "/importacaoweb-7/ExcluirDI.do"
                    Dim strNrSolic As String
                    strNrSolic = LerXML("ID_PROCESSO", "", 0, "", "", 0)
                    strNrSolic = TrataProcesso(strNrSolic)
                    cTextoMsgbox = "SOLICITAÇÃO " & strNrSolic & " EXCLUÍDA COM SUCESSO!"
                    cTextoBotao = "OK"
                    DelayCampo(False)
                    Timer1.Enabled = True
                    DelayCampo(True)
                Case Else

            End Select
        End If
    End Sub

    Private Sub WBrowser_NewWindow(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles WBrowser.NewWindow
        ' Every new-window request is cancelled, so pages cannot open a separate browser window.
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' A CurrentProgress of -1 marks a finished load and is ignored, as are values above the
    ''' maximum; any range error from the bar is swallowed.
    ''' </summary>
    Private Sub WBrowser_ProgressChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserProgressChangedEventArgs) Handles WBrowser.ProgressChanged
        If e.CurrentProgress <> -1 Then
            If e.CurrentProgress <= e.MaximumProgress Then
                Try
                    ' Maximum is assigned before Value so the new value falls inside the range,
                    ' e.g. 5000 of 10000 sets Maximum 10000, then Value 5000.
                    Me.ProgressBar1.Maximum = CInt(e.MaximumProgress)
                    Me.ProgressBar1.Value = CInt(e.CurrentProgress)
                    If Me.ProgressBar1.Value = Me.ProgressBar1.Maximum Then
                        Me.ProgressBar1.Value = Me.ProgressBar1.Maximum
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub WBrowser_StatusTextChanged(sender As Object, e As System.EventArgs) Handles WBrowser.StatusTextChanged
        lblStatus.Text = WBrowser.StatusText
    End Sub

    ''' <summary>
    ''' Later file paths are built by appending names straight onto strCaminhoXML, so the chosen
    ''' folder is passed through StringBarraFinal before the XML combo is refilled.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        If System.IO.Directory.Exists(txtLocalXml.Text) Then
            FolderBrowserDialog1.SelectedPath = txtLocalXml.Text
        End If
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtLocalXml.Text = FolderBrowserDialog1.SelectedPath
            strCaminhoXML = txtLocalXml.Text
            StringBarraFinal(strCaminhoXML, True)
            EncheComboXML(cboXml)
        End If
    End Sub

    ''' <summary>
    ''' Finds the page alert by title; if none exists, the timer re-arms. Otherwise the handler
    ''' walks the alert's child windows and reads each one's text. Known error texts end the fill
    ''' run, and when registering they also write an error XML and close the program. An expected
    ''' text leads to clicking the button captioned cTextoBotao. Any other text moves on to the next
    ''' child.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        Dim TelaMsgBox As IntPtr
        Dim TelaBotao As IntPtr
        Dim TelaCampo As IntPtr
        Dim Result As IntPtr
        Dim tamanhoTituloJanela As Int32

        Timer1.Enabled = False
        bTeveMsg = False
        DelayCampo(False)
        TelaMsgBox = FindWindow(Nothing, "Mensagem da página da web")
        If TelaMsgBox = 0 Then
            TelaMsgBox = FindWindow(Nothing, "Message from webpage")
        End If
        If TelaMsgBox <> 0 Then
            ' Types 5 through 11 in automatic mode, or registering, hide the alert; with bDebug
            ' set it always stays visible.
            If bModoAutomatico And (nTipoPreenchimento = 5 Or nTipoPreenchimento = 6 Or nTipoPreenchimento = 8 Or _
                                    nTipoPreenchimento = 9 Or nTipoPreenchimento = 11 Or nTipoPreenchimento = 10 Or nTipoPreenchimento = 7 Or _
                                    bRegistrar) Then
                If Not bDebug Then ShowWindow(TelaMsgBox, SW_HIDE)
            End If

            Try
                ' obtem a 1.a janela filha da caixa de mensagem
                TelaCampo = GetWindow(TelaMsgBox, GW_CHILD)
                ' The loop ends only by Exit Sub or by Exit Do when GW_HWNDNEXT runs out of
                ' sibling windows.
                Do Until 1 = 0
                    tamanhoTituloJanela = CInt(SendMessage(TelaCampo, WM_GETTEXTLENGTH, 0, 0))
                    ' The buffer holds length + 1 characters so WM_GETTEXT has room for the
                    ' terminating null, and passing Capacity caps the copy.
                    Dim textoJanela As New System.Text.StringBuilder(tamanhoTituloJanela + 1)
                    SendMessage(TelaCampo, WM_GETTEXT, textoJanela.Capacity, textoJanela)
                    ' Generic error phrases match as substrings of the trimmed upper-case text,
                    ' while the importer and AC messages must match exactly.
                    If InStr(textoJanela.ToString.ToUpper.Trim, "ERRO AO") > 0 Or _
                        InStr(textoJanela.ToString.ToUpper.Trim, "ERRO NA APLICAÇÃO") > 0 Then
                        If bRegistrar Then
                            GravaXMLErro(textoJanela.ToString.ToUpper.Trim)
                            FecharPrograma()
                        End If
                        bInicoPreenchimento = False
                        bFinalPreenchimento = True
                        Mensagem(textoJanela.ToString.ToUpper.Trim)
                        Exit Sub
                    ElseIf (textoJanela.ToString.ToUpper.Trim = "USUÁRIO NÃO REPRESENTA O IMPORTADOR." Or _
                        textoJanela.ToString.ToUpper.Trim = "NÚMERO DO AC INVÁLIDO") Then
                        If bRegistrar Then
                            GravaXMLErro(textoJanela.ToString.ToUpper.Trim)
                            FecharPrograma()
                        End If
                        bInicoPreenchimento = False
                        bFinalPreenchimento = True
                        Mensagem(textoJanela.ToString.ToUpper.Trim)
                        Exit Sub

                    End If
                    ' Type 10 accepts a "lot not yet processed" alert for cNrTransmissao and type
                    ' 13 accepts any alert containing cTextoMsgbox; both jump straight to the OK
                    ' click.
                    If nTipoPreenchimento = 10 Then
                        If InStr(textoJanela.ToString.ToUpper.Trim, "O LOTE " & cNrTransmissao & " AINDA NÃO TEVE SEU PROCESSAMENTO") > 0 Then
                            'Ainda existem processos para serem processados pelo Portal Siscomex
                            'Libera o Msgbox para mostrar ao usuário
                            DelayCampo(True)
                            'Fecha a msgbox!
                            cTextoBotao = "OK"
                            GoTo cliqueOK
                        End If
                    ElseIf nTipoPreenchimento = 13 Then
                        If InStr(textoJanela.ToString.ToUpper.Trim, cTextoMsgbox) > 0 Then
                            'Libera o Msgbox para mostrar ao usuário
                            DelayCampo(True)
                            'Fecha a msgbox!
                            cTextoBotao = "OK"
                            GoTo cliqueOK
                        End If
                    End If

                    ' Non-blank text other than the button caption is logged and ends the program
                    ' for types 7 and 9; otherwise it is clicked only when it equals cTextoMsgbox
                    ' exactly. Blank text or the caption itself moves on to the next child.
                    If textoJanela.ToString.Trim <> "" And _
                        textoJanela.ToString.ToUpper.Trim <> cTextoBotao Then
                        If nTipoPreenchimento = 7 Or nTipoPreenchimento = 9 Then
                            GravaXMLErro(textoJanela.ToString.ToUpper.Trim)
                            FecharPrograma()
                        End If
                        'Libera o Msgbox para mostrar ao usuário
                        If textoJanela.ToString.ToUpper.Trim = cTextoMsgbox Then GoTo cliqueOK Else GoTo FimMsgBox
                    Else
                        GoTo FimMsgBox
                    End If


cliqueOK:
                    ' envia um clique no botão (somente para objetos do tipo PushButton)
                    'BM_CLICK
                    TelaBotao = FindWindowEx(TelaMsgBox, 0, "Button", cTextoBotao)

                    If TelaBotao <> 0 Then

                        Dim janelaAtiva As IntPtr
                        janelaAtiva = SetActiveWindow(TelaBotao)
                        ' BM_CLICK is delivered three times in a row, by SendMessage,
                        ' SendNotifyMessage and SendMessage again, with DelayCampo calls between
                        ' them.
                        SendMessage(TelaBotao, BM_CLICK, vbFalse, 0)
                        DelayCampo(False)
                        SendNotifyMessage(TelaBotao, BM_CLICK, vbFalse, Nothing)
                        DelayCampo(False)
                        Result = SendMessage(TelaBotao, BM_CLICK, 0, Nothing)
                        If cTextoMsgbox = "NÚMERO DA LI INVÁLIDO." Then bTeveMsg = True

                        ' Emptying both strings marks the alert as handled, and the tick ends
                        ' without re-arming Timer1; timerScriptErrros waits for exactly this state
                        ' before calling PreencheDI.
                        cTextoMsgbox = ""
                        cTextoBotao = ""
                        Exit Sub

                    End If 'If TelaBotao <> 0 Then

FimMsgBox:
                    TelaCampo = GetWindow(TelaCampo, GW_HWNDNEXT)
                    If TelaCampo = 0 Then
                        Exit Do

                    End If
                Loop
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try

        Else
            ' No alert yet, so Timer1 is re-armed and the next tick polls again.
            Timer1.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Enter applies the typed folder the same way as the browse button, without checking that it
    ''' exists.
    ''' </summary>
    Private Sub txtLocalXml_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtLocalXml.KeyDown
        If e.KeyCode = Keys.Enter Then
            strCaminhoXML = txtLocalXml.Text
            StringBarraFinal(strCaminhoXML, True)
            EncheComboXML(cboXml)
        End If
    End Sub

    ''' <summary>
    ''' Fills the upload dialog's file-name edit and presses its open button. The edit is reached
    ''' through the ComboBoxEx32, ComboBox and Edit children; a missing level writes an error XML
    ''' that names it and calls FecharPrograma.
    ''' </summary>
    Private Sub Timer2_Tick(sender As System.Object, e As System.EventArgs) Handles Timer2.Tick
        Dim TelaMsgBox As IntPtr
        Dim TelaBotao As IntPtr
        Dim Result As IntPtr

        Timer2.Enabled = False
        TelaMsgBox = FindWindow(Nothing, "Escolher arquivo a carregar")
        If TelaMsgBox = 0 Then
            TelaMsgBox = FindWindow(Nothing, "Choose File to Upload")
        End If

        If TelaMsgBox <> 0 Then
            If bModoAutomatico And (nTipoPreenchimento = 5 Or nTipoPreenchimento = 6 Or nTipoPreenchimento = 8 Or _
                                    nTipoPreenchimento = 9 Or nTipoPreenchimento = 11 Or nTipoPreenchimento = 10 Or nTipoPreenchimento = 7 Or _
                                    bRegistrar) Then
                If Not bDebug Then ShowWindow(TelaMsgBox, SW_HIDE)
            End If

            Dim tmp As IntPtr
            tmp = FindWindowEx(TelaMsgBox, 0, "ComboBoxEx32", vbNullString)
            If tmp = IntPtr.Zero Then
                GravaXMLErro("handler ComboBoxEx32")
                FecharPrograma()
            End If

            tmp = FindWindowEx(tmp, 0, "ComboBox", vbNullString)
            If tmp = IntPtr.Zero Then
                GravaXMLErro("handler ComboBox")
                FecharPrograma()
            End If

            tmp = FindWindowEx(tmp, 0, "Edit", vbNullString)
            If tmp = IntPtr.Zero Then
                GravaXMLErro("handler Edit")
                FecharPrograma()
            End If

            ' The path typed into the dialog is whatever txtLocalXml holds at this tick, not
            ' strCaminhoXML.
            SendMessage(tmp, WM_SETTEXT, 0, Me.txtLocalXml.Text)
            DelayCampo(False)

            ' The button caption cTextoBotao is tried first, then the English "&Open"; with bDebug
            ' set nothing is clicked, so the dialog waits for the user.
            TelaBotao = FindWindowEx(TelaMsgBox, 0, "Button", cTextoBotao)
            If TelaBotao = 0 Then
                TelaBotao = FindWindowEx(TelaMsgBox, 0, "Button", "&Open")
            End If
            If Not bDebug Then
                If TelaBotao <> 0 Then

                    ' botão(somente para objetos do tipo PushButton)
                    Dim janelaAtiva As IntPtr
                    janelaAtiva = SetActiveWindow(TelaBotao)
                    SendMessage(TelaBotao, BM_CLICK, vbFalse, 0)
                    SendNotifyMessage(TelaBotao, BM_CLICK, vbFalse, Nothing)
                    Result = SendMessage(TelaBotao, BM_CLICK, 0, Nothing)

                Else

                End If
            End If

        Else
            Timer2.Enabled = True
        End If
    End Sub

    Private Sub WBEmix_DocumentCompleted(sender As Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WBEmix.DocumentCompleted
        lblStatus.Text = e.Url.ToString.ToLower
        Me.ProgressBar1.Value = 0

        ' Both sides are lower-cased, so "/View/certificado.ASPX" still matches the certificate
        ' case.
        Select Case e.Url.LocalPath.ToLower

            Case "/view/Certificado.aspx".ToLower
                ' bPostBack limits the certificate prompt to once until the start page clears the
                ' flag.
                If Not bPostBack Then
                    MsgBox("Selecione o Sistema e Certificado Digital que deseja utilizar.", MsgBoxStyle.Information)
                    bPostBack = True
                End If
            Case "/siscomexImpweb-7/private_siscomeximpweb_inicio.do".ToLower 'página inicial do sistema
                ' Reaching the start page in WBEmix clears bPostBack, shows WBrowser and sends it
                ' to the same start page.
                bPostBack = False
                'ANTES DE ENVIAR LI, É NECESSÁRIO AUTENTICAR O CERTIFICADO
                ' ABRIR SISTEMA A DIRECIONAR A PÁGINA DELE E NÃO A INICIAL

                Me.WBrowser.Visible = True
                WBrowser.Navigate("acesso.siscomexnet.com.br/siscomexImpweb-7/private_siscomeximpweb_inicio.do")
        End Select


    End Sub

    Private Sub WBEmix_Navigated(sender As Object, e As WebBrowserNavigatedEventArgs) Handles WBEmix.Navigated
        lblStatus.Text = e.Url.ToString
    End Sub

    Private Sub WBEmix_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WBEmix.Navigating
        lblStatus.Text = e.Url.ToString
    End Sub

    Private Sub WBEmix_ProgressChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserProgressChangedEventArgs) Handles WBEmix.ProgressChanged
        If e.CurrentProgress <> -1 Then
            If e.CurrentProgress <= e.MaximumProgress Then
                Try
                    Me.ProgressBar1.Maximum = CInt(e.MaximumProgress)
                    Me.ProgressBar1.Value = CInt(e.CurrentProgress)
                    If Me.ProgressBar1.Value = Me.ProgressBar1.Maximum Then
                        Me.ProgressBar1.Value = Me.ProgressBar1.Maximum
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub WBEmix_StatusTextChanged(sender As Object, e As System.EventArgs) Handles WBEmix.StatusTextChanged
        lblStatus.Text = WBEmix.StatusText
    End Sub

    ''' <summary>
    ''' Handles downloads in two stages. In the first, Save is clicked on the File Download dialog,
    ''' and the tick falls through to re-arm the timer. In the second, the Save As dialog's file
    ''' name is replaced with a path under strCaminhoXML chosen by fill type. Save is then clicked
    ''' and the saved file is checked.
    ''' </summary>
    Private Sub Timer3_Tick(sender As System.Object, e As System.EventArgs) Handles Timer3.Tick
        Dim TelaMsgBox As IntPtr
        Dim TelaBotao As IntPtr
        Dim TelaCampo As IntPtr
        Dim Result As IntPtr
        Dim NomeArquivoRetorno As String

        Timer3.Enabled = False
        DelayCampo(False)
        TelaMsgBox = FindWindow(Nothing, "Download de Arquivos")
        If TelaMsgBox = 0 Then
            TelaMsgBox = FindWindow(Nothing, "File Download")
        End If
        If TelaMsgBox <> 0 Then
            If bModoAutomatico And (nTipoPreenchimento = 5 Or nTipoPreenchimento = 6 Or nTipoPreenchimento = 8 Or _
                                    nTipoPreenchimento = 9 Or nTipoPreenchimento = 11 Or nTipoPreenchimento = 10 Or nTipoPreenchimento = 7 Or _
                                    bRegistrar) Then
                If Not bDebug Then ShowWindow(TelaMsgBox, SW_HIDE)
            End If

            TelaBotao = FindWindowEx(TelaMsgBox, 0, "Button", "&Salvar")
            If TelaBotao = 0 Then
                TelaBotao = FindWindowEx(TelaMsgBox, 0, "Button", "&Save")
            End If

            ' After this click, control reaches TentaDenovo, so the timer keeps polling for the
            ' Save As dialog that follows.
            If TelaBotao <> 0 Then
                TelaCampo = SetActiveWindow(TelaMsgBox)
                ' botão(somente para objetos do tipo PushButton)
                SendMessage(TelaBotao, BM_CLICK, vbFalse, 0)
                DelayCampo(False)
                SendNotifyMessage(TelaBotao, BM_CLICK, vbFalse, Nothing)
                DelayCampo(False)
                DelayCampo(False)
                Result = SendMessage(TelaBotao, BM_CLICK, 0, Nothing)

            End If
        Else
            DelayCampo(False)
            TelaMsgBox = FindWindow(Nothing, "Salvar como")
            If TelaMsgBox = 0 Then
                TelaMsgBox = FindWindow(Nothing, "Save as")
            End If
            If TelaMsgBox <> 0 Then
                ' Registering alone does not hide Save As; only types 5 to 11 in automatic mode
                ' do.
                If bModoAutomatico And (nTipoPreenchimento = 5 Or nTipoPreenchimento = 6 Or nTipoPreenchimento = 8 Or _
                                        nTipoPreenchimento = 9 Or nTipoPreenchimento = 11 Or nTipoPreenchimento = 10 Or nTipoPreenchimento = 7) Then
                    If Not bDebug Then ShowWindow(TelaMsgBox, SW_HIDE)
                End If

                ' botão Save (Todos os nomes de IDE ficam com a caption em Inglês)
                Dim tmp As IntPtr

                ' On XP the edit sits under ComboBoxEx32; on other systems it sits under
                ' DUIViewWndClassName, DirectUIHWND and FloatNotifySink. Any missing level retries
                ' on the next tick instead of failing.
                Dim OS As Microsoft.VisualBasic.Devices.ComputerInfo
                OS = New Microsoft.VisualBasic.Devices.ComputerInfo
                If InStr(OS.OSFullName.ToUpper, "MICROSOFT WINDOWS XP") > 0 Then
                    tmp = FindWindowEx(TelaMsgBox, 0, "ComboBoxEx32", vbNullString)
                    If tmp = IntPtr.Zero Then GoTo TentaDenovo
                Else
                    tmp = FindWindowEx(TelaMsgBox, 0, "DUIViewWndClassName", vbNullString)
                    If tmp = IntPtr.Zero Then GoTo TentaDenovo

                    tmp = FindWindowEx(tmp, 0, "DirectUIHWND", vbNullString)
                    If tmp = IntPtr.Zero Then GoTo TentaDenovo

                    tmp = FindWindowEx(tmp, 0, "FloatNotifySink", vbNullString)
                    If tmp = IntPtr.Zero Then GoTo TentaDenovo
                End If

                tmp = FindWindowEx(tmp, 0, "ComboBox", vbNullString)
                If tmp = IntPtr.Zero Then GoTo TentaDenovo

                tmp = FindWindowEx(tmp, 0, "Edit", vbNullString)
                If tmp = IntPtr.Zero Then GoTo TentaDenovo

                ' The suggested file name is read so it can be kept or extended below.
                Dim buffLength As Integer = CInt(SendMessage(tmp, WM_GETTEXTLENGTH, 0, 0))
                Dim nomeArquivoAtual As New System.Text.StringBuilder(buffLength + 1)
                SendMessage(tmp, WM_GETTEXT, nomeArquivoAtual.Capacity, nomeArquivoAtual)


                ' Type 5 prefixes the suggested name with cNomeArqEstPropria's base name and "_".
                ' Types 10 and 11 use that base name plus "_" and cNrTransmissao (or "RET_" and
                ' the number when cNomeArqEstPropria is Nothing) and delete any existing file.
                ' Type 9 uses cNomeArqLI, and 15 uses the base name with ".PDF". Example: path
                ' C:\X\, "LOTE.xml", number 77 and type 10 give C:\X\LOTE_77.XML.
                If nTipoPreenchimento = 5 Then
                    NomeArquivoRetorno = strCaminhoXML &
                                                    Path.GetFileNameWithoutExtension(cNomeArqEstPropria) & "_" _
                                                     & nomeArquivoAtual.ToString
                ElseIf nTipoPreenchimento = 10 Or nTipoPreenchimento = 11 Then
                    NomeArquivoRetorno = strCaminhoXML &
                                                    Path.GetFileNameWithoutExtension(cNomeArqEstPropria)
                    If IsNothing(cNomeArqEstPropria) Then
                        NomeArquivoRetorno &= "RET_" & cNrTransmissao & ".XML"
                    Else
                        NomeArquivoRetorno &= "_" & cNrTransmissao & ".XML"
                    End If
                    If System.IO.File.Exists(NomeArquivoRetorno) Then
                        System.IO.File.Delete(NomeArquivoRetorno)
                        DelayCampo(True)
                    End If
                ElseIf nTipoPreenchimento = 9 Then
                    If InStr(nomeArquivoAtual.ToString.ToUpper, ".PDF") = 0 Then
                        NomeArquivoRetorno = strCaminhoXML & cNomeArqLI
                    Else
                        NomeArquivoRetorno = strCaminhoXML & cNomeArqLI & ".PDF"
                    End If
                ElseIf nTipoPreenchimento = 15 Then
                    NomeArquivoRetorno = strCaminhoXML &
                                                    Path.GetFileNameWithoutExtension(cNomeArqEstPropria) & ".PDF"
                Else
                    NomeArquivoRetorno = (strCaminhoXML & nomeArquivoAtual.ToString)
                End If
                ' A file name without ".XML" gets it appended, except for types 9 and 15; e.g.
                ' type 5 with suggestion "retorno" becomes C:\X\LOTE_retorno.XML.
                If InStr(Path.GetFileName(NomeArquivoRetorno).ToUpper, ".XML") = 0 And nTipoPreenchimento <> 9 And nTipoPreenchimento <> 15 Then
                    NomeArquivoRetorno &= ".XML"
                End If
                ' WM_SETTEXT replaces the edit's text with the full path, so the dialog saves into
                ' strCaminhoXML instead of its default folder.
                SendMessage(tmp, WM_SETTEXT, 0, NomeArquivoRetorno)
                DelayCampo(False)

                ' envia um clique no botão (somente para objetos do tipo PushButton)
                'BM_CLICK
                TelaBotao = FindWindowEx(TelaMsgBox, 0, "Button", cTextoBotao)

                If Not bDebug Then
                    If TelaBotao = 0 Then
                        TelaBotao = FindWindowEx(TelaMsgBox, 0, "Button", "&Save")
                    End If

                    If TelaBotao <> 0 Then
                        TelaCampo = SetActiveWindow(TelaBotao)
                        DelayCampo(False)
                        SendMessage(TelaBotao, BM_CLICK, vbFalse, 0)
                        DelayCampo(False)
                        SendNotifyMessage(TelaBotao, BM_CLICK, vbFalse, Nothing)
                        DelayCampo(False)
                        Result = SendMessage(TelaBotao, BM_CLICK, 0, Nothing)
                        DelayCampo(False)


                        ' The saved path is checked with VerificarArquivoSalvo. Type 9 then keeps
                        ' the page HTML, sets bPostBack and clicks the "editar" element to
                        ' continue; other types close the program.
                        VerificarArquivoSalvo(NomeArquivoRetorno)
                        If nTipoPreenchimento = 9 Then
                            'Esperar DOWNLOAD SER FEITO PARA FAZER LOGON NO SISCOMEXNET E SETAR A FLAG
                            bBaixaPDF = False
                            strGetHtml = WBrowser.DocumentText
                            bPostBack = True
                            WBrowser.Document.GetElementById("editar").InvokeMember("click")
                        Else
                            'Esperar DOWNLOAD SER FEITO PARA FECHAR PROGRAMA
                            FecharPrograma()

                        End If
                    End If
                End If
                ' Exiting here skips TentaDenovo, so once Save As has been handled the timer stays
                ' off.
                Exit Sub
            End If
        End If
' Reached when neither dialog is present, after the download dialog was handled, or when a Save As
' lookup failed.
TentaDenovo:
        Timer3.Enabled = True
    End Sub

    ''' <summary>
    ''' Captures the browser's on-screen area minus its bottom 100 pixels to IMG\&lt;name&gt;.PNG,
    ''' turns it into &lt;name&gt;.PDF with GerarPDFImagem, then deletes the PNG. CopyFromScreen
    ''' copies screen pixels, so whatever covers the browser at that moment is captured.
    ''' </summary>
    Private Sub GravarImagemTela(ByVal strArquivoImagem As String)
        If Not System.IO.Directory.Exists(strCaminhoXML & "\IMG") Then System.IO.Directory.CreateDirectory(strCaminhoXML & "\IMG")


        Dim ImagemTela As New Bitmap(WBrowser.ClientRectangle.Width, _
                                    WBrowser.ClientRectangle.Height - 100)
        Dim ImagemGrafica As Graphics = Graphics.FromImage(ImagemTela)
        Try
            ImagemGrafica.CopyFromScreen(WBrowser.PointToScreen(New Point(0, 0)), New Point(0, 0), New Size(WBrowser.Width, WBrowser.Height - 100))
            ImagemTela.Save(strCaminhoXML & "\IMG\" & strArquivoImagem & ".PNG")
        Finally
            ImagemGrafica.Dispose()
            ImagemTela.Dispose()
        End Try
        VerificarArquivoSalvo(strCaminhoXML & "\IMG\" & strArquivoImagem & ".PNG")
        Call GerarPDFImagem(strArquivoImagem)

        System.IO.File.Delete(strCaminhoXML & "\IMG\" & strArquivoImagem & ".PNG")

    End Sub

    Private Sub GerarPDFImagem(ByVal strArqRecibo As String)
        Dim doc As New PdfDocument

        Dim pag As New PdfPage

        doc.Pages.Add(pag)

        Using view As XImage = XImage.FromFile(strCaminhoXML & "\IMG\" & strArqRecibo & ".PNG")
            ' Page size is pixels × 100 / resolution, using the horizontal resolution for both
            ' sides; e.g. 960 × 480 pixels at 96 DPI give a 1000 × 500 page.
            pag.Width = ((view.PixelWidth * 100) / view.HorizontalResolution)
            pag.Height = ((view.PixelHeight * 100) / view.HorizontalResolution)
            Dim graphic As XGraphics = XGraphics.FromPdfPage(pag)
            graphic.DrawImage(view, 0, 0, pag.Width, pag.Height)
        End Using

        ' The PDF is written directly under strCaminhoXML, not in IMG, and then checked with
        ' VerificarArquivoSalvo.
        doc.Save(strCaminhoXML & strArqRecibo & ".PDF")
        doc.Close()
        pag.Close()
        doc.Dispose()
        VerificarArquivoSalvo(strCaminhoXML & strArqRecibo & ".PDF")
    End Sub

    ''' <summary>
    ''' The timer never disables itself here, so this runs on every interval. It closes any
    ''' script-error dialog with WM_CLOSE. It then either reloads strLinkAtual while bClicaBotao is
    ''' set, clearing the flag only if Navigate does not throw, or continues the step named in
    ''' strOndeEstou.
    ''' </summary>
    Private Sub timerScriptErrros_Tick(sender As System.Object, e As System.EventArgs) Handles timerScriptErrros.Tick
        Dim TelaMsgBox As IntPtr
        Dim Result As IntPtr

        DelayCampo(False)

        TelaMsgBox = FindWindow(Nothing, "ERRO DE SCRIPT")
        If TelaMsgBox = 0 Then
            TelaMsgBox = FindWindow(Nothing, "SCRIPT ERROR")
        End If
        If TelaMsgBox <> 0 Then ' Verifica se a caixa de diálogo existe
            Result = SendMessage(TelaMsgBox, WM_CLOSE, 0, 0)

        End If
        'Tenta novamente re-carregar a página atual.
        If bClicaBotao Then
            DelayCampo(False)
            Try
                WBrowser.Navigate(strLinkAtual)
                bClicaBotao = False 'Ok, já carregou a página atual
            Catch ex As Exception
                DelayCampo(False)
            End Try
        Else
            '-----------Continua o processo de preenchimento
            Select Case strOndeEstou.ToUpper
                Case "NOVASOLICITACAO"
#Region "Nova Solicitação"

                    'Primeira Tela
                    If Not Timer1.Enabled And cTextoMsgbox = "" Then
                        strOndeEstou = ""
                        ncontaClick = 0
                        PreencheDI()
                    Else
                        WBrowser.Document.GetElementById("idH2tab1").Children().Item(0).InvokeMember("click")
                        ncontaClick += 1
                    End If
#End Region
                Case "ADICAO"
#Region "Adição"
                    If Not IsNothing(WBrowser.Document.GetElementById("save_close")) Then
                        ' ncontaClick goes 0, 1, 2 on the first ticks that find save_close, so the
                        ' save is clicked on the fourth; clearing strOndeEstou stops this case
                        ' from running again.
                        If ncontaClick > 2 Then
                            strOndeEstou = ""
                            ncontaClick = 0
                            WBrowser.Document.GetElementById("save_close").InvokeMember("click") ' Clica em salvar adição
                        End If
                        ncontaClick += 1
                    End If


#End Region
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Every field is a String, so amounts and the payment date-time are kept as text and must be
    ''' converted before any arithmetic or comparison.
    ''' </summary>
    Public Structure AFRMMStruct
        Dim Processo As String
        Dim NumeroCE As String
        Dim TextoRetorno As String
        Dim NumeroPedido As String
        Dim Consignatario As String
        Dim Banco As String
        Dim Agencia As String
        Dim ContaCorrente As String
        Dim ValorAFRMM As String
        Dim ValorTarifa As String
        Dim ValorTaxaUtilizacaoMercante As String
        Dim ValorTotalDebito As String
        Dim DataHoraPagto As String
    End Structure
End Class
