' Drives a multi-step web workflow by reacting to every completed page load in the embedded
' browser, choosing what to do from the URL's local path. Each branch fills fields, clicks
' elements or navigates, so the next load calls the same handler again and the chain of pages
' becomes the chain of steps. Form-level flags shared with the rest of the class decide whether a
' branch acts: bInicoPreenchimento marks a run in progress, bFinalPreenchimento ends all work,
' bPostBack separates a first load from a repeat, and bModoAutomatico with nTipoPreenchimento
' selects the job. Counters such as nContaArq/nTotArq, nTentativas and nContaItem carry batch
' position and retry counts between loads. Server errors, the logged-in user check and the fill
' state are handled before the path dispatch.
Imports System.Security.Permissions
Imports System.IO
Imports System.Threading
Partial Public Class frmPreenchimento
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs once per finished document. Only e.Url.LocalPath picks the branch, so the host and the
    ''' query string never affect which case runs. Most branches finish by clicking or navigating,
    ''' which makes the browser load a new page and re-enter this handler.
    ''' </summary>
    Private Sub WBrowser_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WBrowser.DocumentCompleted
        ' The status label shows the full URL in lower case, and the progress bar is reset on
        ' every load, even when the run has already ended.
        lblStatus.Text = LCase(e.Url.ToString)
        ProgressBar1.Value = 0
        ' After a run ends (lot done, DI filled, LI diagnostics done, LI consult loop done), every
        ' later load stops here, so leftover navigation cannot restart any step.
        If bFinalPreenchimento = True Then
            Exit Sub
        End If
        ' The page title is upper-cased and searched for "HTTP 500". Doing this before anything
        ' else means no branch tries to read elements from a server error page.
        If InStr(WBrowser.Document.Title.ToUpper, "HTTP 500", CompareMethod.Binary) > 0 Then
            ' On the LI request list a server error is handled by going back. Reloading the
            ' previous page fires this handler again, which repeats that step.
            If e.Url.LocalPath = "/li_web-7/liweb_listar_solicitacoes.do" Then
                WBrowser.GoBack()
                Exit Sub
            End If
            ' Unattended runs record the title as the error and shut down. An interactive run only
            ' shows the title, and the user decides what to do next.
            If bModoAutomatico = True Then
                GravaXMLErro(WBrowser.Document.Title.ToUpper)
                Mensagem("FINALIZANDO PROGRAMA.")
                FecharPrograma()
            Else
                MsgBox(WBrowser.Document.Title.ToUpper, MsgBoxStyle.Critical)
            End If

            Exit Sub
        End If

        If nTipoPreenchimento <> 13 And nTipoPreenchimento <> 15 Then
            If cNomeUsuario <> "" And cDocumentoUsuario <> "" Then
                If Not IsNothing(WBrowser.Document.GetElementById("id-sistema")) Then
                    If WBrowser.Document.GetElementById("id-sistema").Children.Count > 1 Then
                        Try
                            ' The header child that holds the user text differs by BrowserVer:
                            ' child 0 from version 11 upward, child 1 below that. A failure while
                            ' reading it only shows a message, and the page dispatch still runs.
                            If BrowserVer >= 11 Then
                                VerificaUsuario(WBrowser.Document.GetElementById("id-sistema").Children(0).OuterText)
                            Else
                                VerificaUsuario(WBrowser.Document.GetElementById("id-sistema").Children(1).OuterText)
                            End If
                        Catch ex As Exception
                            MsgBox("Erro buscando usuário", MsgBoxStyle.Critical)
                        End Try
                    End If
                End If
            End If
        End If

        ' Each Case is one page of the workflow. Several pages are visited more than once in a
        ' run, so a branch often checks bInicoPreenchimento or bPostBack first.
        Select Case e.Url.LocalPath
            Case "/siscomexImpweb-7/login_cert.jsp"
                ' Types 5 to 11, and runs with bRegistrar set, are the unattended jobs. For these
                ' a "Forbidden" body on the certificate login page is treated as fatal and
                ' recorded before closing.
                If bModoAutomatico = True And (nTipoPreenchimento = 5 Or nTipoPreenchimento = 6 Or nTipoPreenchimento = 8 Or nTipoPreenchimento = 9 Or nTipoPreenchimento = 7 Or nTipoPreenchimento = 10 Or nTipoPreenchimento = 11 Or bRegistrar = True) Then
                    If InStr(WBrowser.DocumentText, "Forbidden", CompareMethod.Binary) > 0 Then
                        GravaXMLErro("Forbidden - You don't have permission to access")
                        FecharPrograma()
                    End If
                End If
                If IsNothing(WBrowser.Document.GetElementById("cpfsenha")) = True Then
                    cmdPreencher.Enabled = False
                    Mensagem("SELECIONE O CERTIFICADO DIGITAL.")
                    cNomeUsuario = ""
                    cDocumentoUsuario = ""
                Else
                    Dim nCont As Integer
                    ' Only the first link whose HTML contains the start-page path is clicked. If
                    ' no link matches, the handler does nothing and waits.
                    For nCont = 0 To WBrowser.Document.Links.Count - 1
                        If InStr(WBrowser.Document.Links(nCont).OuterHtml, "/siscomexImpweb-7/inicio.html", CompareMethod.Binary) > 0 Then
                            WBrowser.Document.Links(nCont).InvokeMember("click")
                            Exit For
                        End If
                    Next
                End If

            Case "/siscomexImpweb-7/inicio.html"
                ' Reaching the start page clears bPostBack, so the next form page counts as a
                ' first load. The manual fill types 0, 1 and 3 get their button back.
                bPostBack = False
                If nTipoPreenchimento = 0 Or nTipoPreenchimento = 3 Or nTipoPreenchimento = 1 Then
                    cmdPreencher.Enabled = True
                End If
            Case "/siscomexImpweb-7/private_siscomeximpweb_inicio.do"
                If bModoAutomatico = True And (nTipoPreenchimento = 5 Or nTipoPreenchimento = 6 Or nTipoPreenchimento = 8 Or nTipoPreenchimento = 9 Or nTipoPreenchimento = 7 Or nTipoPreenchimento = 10 Or nTipoPreenchimento = 11 Or bRegistrar = True) Then
                    ' Unattended jobs hide the window, except in debug mode and for type 5, which
                    ' stays visible.
                    If bDebug = False And nTipoPreenchimento <> 5 Then
                        Me.Visible = False
                    End If
                    ' A start page without the "id-sistema" header means the session did not open.
                    ' The error is recorded and the program closes.
                    If IsNothing(WBrowser.Document.GetElementById("id-sistema")) = True Then
                        GravaXMLErro("FALHA DE ACESSO")
                        FecharPrograma()
                    End If
                End If
                ' The user is parsed only when both cached values are empty. The nested header
                ' text is split on " - ": for example, "NAME - 123" gives name "NAME" and document
                ' "123". The text needs that separator, because without it reading element 1
                ' raises an exception.
                If cNomeUsuario = "" And cDocumentoUsuario = "" Then
                    Dim cUsuarioTmp() As String
                    cUsuarioTmp = Split(WBrowser.Document.GetElementById("id-sistema").Children(0).Children(0).Children(0).Children(0).OuterText, " - ")
                    cNomeUsuario = cUsuarioTmp(0)
                    cDocumentoUsuario = cUsuarioTmp(1)
                End If
                lblMensagem.Text = ""
                If Me.Visible = False Then
                    Call FechaMsgFixa()
                End If
                If bModoAutomatico = True Then
                    Select Case nTipoPreenchimento
                        Case 3
                            ' Type 3 fills one item by calling the button handler directly, with
                            ' no user click.
                            Call cmdPreencher_Click(sender, e)
                        Case 1
                            ' Type 1 works through a lot. Each return to the start page takes
                            ' aArqsLI(nContaArq), fills it, then moves the counter on, and the <=
                            ' test makes nTotArq the last index used. For example, with nTotArq =
                            ' 2 and a counter starting at 0, files 0, 1 and 2 are filled, and the
                            ' fourth visit ends the lot.
                            If nContaArq <= nTotArq Then
                                cNomeArqLI = aArqsLI(nContaArq)
                                Call cmdPreencher_Click(sender, e)
                                nContaArq += 1
                            Else
                                If bRegistrar = True Then FecharPrograma()
                                Me.Cursor = Cursors.Default
                                MsgBox("Preenchimento do lote " & cNomeLote & " terminado.", MsgBoxStyle.Information)
                                bModoAutomatico = False
                                bInicoPreenchimento = False
                                bFinalPreenchimento = True
                            End If
                        Case 5
                            ' Type 5 chooses the upload menu by the extension of the local file.
                            ' The extension is upper-cased first, so ".xml" also matches. ".XML"
                            ' adds the ?xml=s query, and any other extension navigates nowhere.
                            ' Like every navigation here, the host is a fixed one when bModoEmix
                            ' is set, otherwise cLinkSiscomex.
                            bInicoPreenchimento = True
                            Mensagem("CARREGANDO PAGINA DE ESTRUTURA PROPRIA DA DI")
                            Select Case Path.GetExtension(txtLocalXml.Text.ToUpper)
                                Case ".TXT"
                                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/EstruturaPropriaMenu.do")
                                Case ".XML"
                                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/EstruturaPropriaMenu.do?xml=s")
                            End Select
                        Case 10
                            bInicoPreenchimento = True
                            Mensagem("CARREGANDO PAGINA DE ESTRUTURA PROPRIA DA LI")
                            WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_li_transmitir_lote.do")
                        Case 11
                            bInicoPreenchimento = True
                            Mensagem("CARREGANDO PAGINA DE CONSULTA DE LOTE DA LI")
                            WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_consultar_resultado_processamento_lote.do")
                        Case 6
                            ' Types 6, 7 and 8 leave the handler right after navigating. Types 5,
                            ' 10 and 11 reach the end of the Select instead, with the same effect.
                            bInicoPreenchimento = True
                            Mensagem("CARREGANDO PAGINA DE DIAGNOSTICOS")
                            WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/ConsultarDiagnosticoMenu.do")
                            Exit Sub
                        Case 7
                            bInicoPreenchimento = True
                            Mensagem("CARREGANDO PAGINA DE CONSULTA")
                            WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/ConsultarDIMenu.do")
                            Exit Sub
                        Case 8
                            bInicoPreenchimento = True
                            Mensagem("CARREGANDO PAGINA DE DIAGNOSTICOS")
                            WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_diagnostico_li.do")
                            Exit Sub
                        Case 9
                            bInicoPreenchimento = True
                            Mensagem("CARREGANDO PAGINA DE CONSULTA")
                            If nTotArq = 0 Then
                                cNomeArqLI = cNrTransmissao
                                WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_consultar_filtro_li.do")
                            Else
                                If nContaArq <= nTotArq Then
                                    cNomeArqLI = aArqsLI(nContaArq)
                                    nContaArq += 1
                                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_consultar_filtro_li.do")
                                Else
                                    ' After the last LI of a batch is consulted, the run ends and
                                    ' the program closes.
                                    Me.Cursor = Cursors.Default
                                    bModoAutomatico = False
                                    bInicoPreenchimento = False
                                    bFinalPreenchimento = True
                                    FecharPrograma()
                                End If

                            End If
                    End Select
                End If
            Case "/importacaoweb-7/EstruturaPropriaMenu.do"
                ' Upload page: clicking the first cell of TABLE_1 opens the file chooser.
                ' cTextoBotao is set to "&Abrir" and Timer2 is enabled before that click, so both
                ' are in place while the chooser is open. After the DelayCampo(True) wait, the
                ' second cell sends the file. The fixed child path depends on the page keeping its
                ' table layout.
                If bInicoPreenchimento = True Then
                    Mensagem("SELECIONANDO ARQUIVO " & cNomeArqEstPropria & " PARA ENVIO")
                    cTextoBotao = "&Abrir"
                    Timer2.Enabled = True
                    WBrowser.Document.GetElementById("TABLE_1").Children(0).Children(0).Children(0).Children(0).InvokeMember("click")
                    DelayCampo(True)
                    Mensagem("ENVIANDO ARQUIVO " & cNomeArqEstPropria)
                    WBrowser.Document.GetElementById("TABLE_1").Children(0).Children(0).Children(1).Children(0).InvokeMember("click")
                End If
            Case "/li_web-7/liweb_menu_li_transmitir_lote.do"
                ' Same upload pattern for an LI lot, but the file input and the send button are
                ' found by the ids "arquivo" and "enviar".
                If bInicoPreenchimento = True Then
                    Mensagem("SELECIONANDO ARQUIVO " & cNomeArqEstPropria & " PARA ENVIO")
                    cTextoBotao = "&Abrir"
                    Timer2.Enabled = True
                    WBrowser.Document.GetElementById("arquivo").InvokeMember("click")
                    DelayCampo(True)
                    Mensagem("ENVIANDO ARQUIVO " & cNomeArqEstPropria)
                    WBrowser.Document.GetElementById("enviar").InvokeMember("click")
                End If
            Case "/importacaoweb-7/EnviaArquivoEstruturaPropria.do", "/importacaoweb-7/TransmitirDeclaracaoXml.do"
                ' Reached after either DI upload page. A cell in the second row is clicked first,
                ' then the TABLE_2 button. Timer3 is armed with "Sa&lvar" before that second
                ' click. The ampersand follows the Windows access-key convention for button
                ' captions.
                WBrowser.Document.GetElementById("TABLE_1").Children(0).Children(1).Children(3).Children(0).InvokeMember("click")
                DelayCampo(True)
                Mensagem("SALVANDO ARQUIVO DE RETORNO")
                cTextoBotao = "Sa&lvar"
                Timer3.Enabled = True
                WBrowser.Document.GetElementById("TABLE_2").Children(0).Children(0).Children(0).Children(0).InvokeMember("click")
            Case "/li_web-7/liweb_transmitir_lote_li.do"
                If bInicoPreenchimento = False Then Exit Sub
                Dim bArqProcessado As Boolean
                ' The "errodiagborda" marker in the page sets bArqProcessado to False; without the
                ' marker it is True.
                bArqProcessado = IIf(InStr(WBrowser.DocumentText, "errodiagborda", CompareMethod.Binary) > 0, False, True)
                DelayCampo(True)
                If bArqProcessado = True Then
                    ' The lot number is read from the first text of "form" after Trim and ToUpper,
                    ' with "LOTE: " removed. For example, "Lote: 12345" becomes "12345". It is
                    ' stored in cNrTransmissao before being recorded, and both paths then close
                    ' the program.
                    cNrTransmissao = Replace(WBrowser.Document.GetElementById("form").Children(0).Children(0).OuterText.Trim.ToUpper, "LOTE: ", "")
                    GravaXMLErro("LOTE NÃO PROCESSADO " & cNrTransmissao)
                    Mensagem("FINALIZADO ENVIO DA LI")
                    FecharPrograma()
                Else
                    GravaXMLErro(WBrowser.Document.GetElementById("TABLE_2").OuterText)
                    FecharPrograma()
                End If
            Case "/li_web-7/liweb_menu_consultar_resultado_processamento_lote.do"
                If bInicoPreenchimento = False Then Exit Sub
                DelayCampo(True)
                ' Polls the lot result. Each load blocks the UI thread for nTempoEspera
                ' milliseconds, fills the lot id, arms the save timer and submits. The message
                ' shows the attempt number starting at 1. With nTentativas starting at 0, attempts
                ' 0 to 9 run, and the eleventh load records the lot as not processed.
                If nTentativas < 10 Then
                    Thread.Sleep(nTempoEspera)
                    PreencheWebBrowser(WBrowser, "identificadorLote", cNrTransmissao, "value")
                    Mensagem("SALVANDO ARQUIVO DE RETORNO. TENTATIVA " & nTentativas + 1)
                    DelayCampo(True)
                    cTextoBotao = "Sa&lvar"
                    Timer3.Enabled = True
                    WBrowser.Document.GetElementById("enviar").InvokeMember("click")
                    Timer1.Enabled = True
                    nTentativas += 1
                Else
                    GravaXMLErro("LOTE NÃO PROCESSADO " & cNrTransmissao)
                    FecharPrograma()
                End If
            Case "/importacaoweb-7/ConsultarDiagnosticoMenu.do"
                ' Fills the transmission number and fires onblur so the page's own script reacts
                ' as if a user had typed it, then pauses and submits through the TABLE_2 button.
                PreencheWebBrowser(WBrowser, "nrTransmissao", cNrTransmissao, "value", "onblur")
                DelayCampo(False)
                WBrowser.Document.GetElementById("TABLE_2").Children(0).Children(0).Children(0).Children(0).InvokeMember("click")
            Case "/importacaoweb-7/ConsultarDiagnostico.do"
                Mensagem("SALVANDO ARQUIVO DE RETORNO")
                ' The diagnostic result is saved through a dialog. Timer3 and its caption are set
                ' before the TABLE_4 button is clicked.
                cTextoBotao = "Sa&lvar"
                Timer3.Enabled = True
                WBrowser.Document.GetElementById("TABLE_4").Children(0).Children(0).Children(0).Children(0).InvokeMember("click")
            Case "/importacaoweb-7/ConsultarDIMenu.do"
                PreencheWebBrowser(WBrowser, "nrDeclaracao", cNrTransmissao, "value", "onblur")
                Mensagem("CONSULTANDO DI " & cNrTransmissao)
                DelayCampo(False)
                cTextoBotao = "OK"
                Timer1.Enabled = True
                WBrowser.Document.GetElementById("TABLE_4").Children(0).Children(0).Children(0).Children(0).InvokeMember("click")
            Case "/importacaoweb-7/ConsultarDI.do"
                If Timer1.Enabled = True Then Timer1.Enabled = False
                Mensagem("SALVANDO ARQUIVO DE RETORNO")
                ' PopUpPagina is attached to the element's onclick before the click is invoked, so
                ' the handler is already in place for that click.
                WBrowser.Document.GetElementById("consultarXmlDi").AttachEventHandler("onclick", New EventHandler(AddressOf PopUpPagina))
                WBrowser.Document.GetElementById("consultarXmlDi").InvokeMember("click")
            Case "/li_web-7/liweb_menu_novo_li.do", "/li_web-7/liweb_listar_li_substitutivo.do"
                ' New LI and substitute LI list pages only start filling on a first load. A load
                ' with bPostBack set is left alone.
                If bInicoPreenchimento = False Then Exit Sub
                If Timer1.Enabled = True Then Timer1.Enabled = False
                If bPostBack = False Then
                    PreencheLI()
                End If
            Case "/importacaoweb-7/ElaborarDIMenu.do"
                ' DI elaboration is ignored outside a run, and also while strOndeEstou is
                ' "ADICAO".
                If bInicoPreenchimento = False Or strOndeEstou = "ADICAO" Then Exit Sub
                If bPostBack = False Then
                    If Not IsNothing(WBrowser.Document.GetElementById("tpDeclaracao")) Then
                        ' Filling takes two passes. The first load has an empty tpDeclaracao, so
                        ' the type is read from the XML, stored in cTipoDeclaracao and set with
                        ' onchange. A later load that shows that same value calls PreencheDI. Any
                        ' other non-empty value does nothing.
                        If WBrowser.Document.GetElementById("tpDeclaracao").GetAttribute("value") = "" Then
                            cTipoDeclaracao = LerXML("TIPO_DECLARACAO")
                            PreencheWebBrowser(WBrowser, "tpDeclaracao", cTipoDeclaracao, "value", "onchange")
                        ElseIf WBrowser.Document.GetElementById("tpDeclaracao").GetAttribute("value") = cTipoDeclaracao Then
                            PreencheDI()
                        End If

                    End If
                End If
            Case "/importacaoweb-7/SalvarDiAjax.do"
                If bInicoPreenchimento = False Then Exit Sub
                If bPostBack = False Then
                    ' PreencheAdicoes is called only on a first load of the save page; a repeat
                    ' load with bPostBack set skips it.
                    PreencheAdicoes()
                End If
            Case "/importacaoweb-7/VoltarDI.do"
                If bInicoPreenchimento = False Then Exit Sub
                'Atribui ADC Anterior
                If xmlNodeAdicoes.ChildNodes.Count = nContaAdicao Then
                    xmlNodePagamentos = Xml.GetElementsByTagName("PAGAMENTOS").Item(0)
                    If LerXML("CONTA", "NODE_PAGAMENTOS", 0, "NR_BANCO") <> "" And LerXML("CONTA", "NODE_PAGAMENTOS", 0, "ID_AGENCIA") <> "" And LerXML("CONTA", "NODE_PAGAMENTOS", 0, "NR_CONTA") <> "" Then
                        PreencheWebBrowser(WBrowser, "banco", LerXML("CONTA", "NODE_PAGAMENTOS", 0, "NR_BANCO"), "value")
                        DelayCampo(False)
                        PreencheWebBrowser(WBrowser, "agencia", LerXML("CONTA", "NODE_PAGAMENTOS", 0, "ID_AGENCIA"), "value")
                        DelayCampo(False)
                        PreencheWebBrowser(WBrowser, "contaCorrente", LerXML("CONTA", "NODE_PAGAMENTOS", 0, "NR_CONTA"), "value")
                        DelayCampo(False)
                        Dim nContaPgtoEstr As Integer = 0
                        ' Only children named PAGAMENTO add a row, so the CONTA element read above
                        ' is skipped. The value's decimal point becomes a comma: for example,
                        ' "1234.56" becomes "1234,56". Each row is added with "incluir99".
                        For nContaPgtoEstr = 0 To xmlNodePagamentos.ChildNodes.Count - 1
                            If xmlNodePagamentos.ChildNodes(nContaPgtoEstr).Name = "PAGAMENTO" Then
                                PreencheWebBrowser(WBrowser, "receitaDC", LerXML("PAGAMENTO", "NODE_PAGAMENTOS", nContaPgtoEstr, "ID_TRIBUTO"), "value")
                                DelayCampo(False)
                                PreencheWebBrowser(WBrowser, "valorTotal", LerXML("PAGAMENTO", "NODE_PAGAMENTOS", nContaPgtoEstr, "VALOR").Replace(".", ","), "value")
                                DelayCampo(False)
                                WBrowser.Document.GetElementById("incluir99").InvokeMember("click")
                            End If
                        Next
                        Dim cNrProcessoTemp As String = LerXML("ID_PROCESSO", "")
                        cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                        ' The expected confirmation text and the "OK" caption are stored, and
                        ' Timer1 is enabled before the save click, so they are ready when the
                        ' click returns.
                        cTextoMsgbox = "SOLICITAÇÃO DE DI """ & cNrProcessoTemp & """ SALVA COM SUCESSO."
                        cTextoBotao = "OK"
                        Timer1.Enabled = True
                        WBrowser.Document.GetElementById("salvarDi").InvokeMember("click")
                    End If
                    DelayCampo(False)
                    Mensagem("PREENCHIMENTO FINALIZADO.")
                    Me.Cursor = Cursors.Default
                    Dim cTextoMsg As String
                    cTextoMsg = "Terminado o preenchimento das informações."
                    cTextoMsg &= vbCrLf & vbCrLf & "CONFIRA TODAS AS INFORMAÇÕES PREENCHIDAS ENTRANDO NO SITE DO SISCOMEX."
                    MsgBox(cTextoMsg, MsgBoxStyle.Information, "Preenchimento Finalizado")
                    bInicoPreenchimento = False
                    bFinalPreenchimento = True
                    bModoAutomatico = False
                Else
                    If bPostBack = False Then
                        retornaAdicoes()
                    End If
                End If
            Case "/li_web-7/liweb_listar_solicitacoes.do"
                If bInicoPreenchimento = False Then Exit Sub
                If Not IsNothing(WBrowser.Document.GetElementById("tabela")) Then
                    Dim oTableTmp As HtmlElement
                    Dim nCont As Integer
                    Dim cNrProcessoTemp As String
                    ' Children(1) of "tabela" is taken as the row container. Column 2 of each row
                    ' is compared, upper-cased, with the processed process number, so a match
                    ' needs TrataProcesso to return upper-case text. The first match clicks the
                    ' link in column 13 and stops.
                    oTableTmp = WBrowser.Document.GetElementById("tabela").Children(1)
                    cNrProcessoTemp = LerXML("ID_PROCESSO")
                    cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                    For nCont = 0 To oTableTmp.Children.Count - 1
                        If UCase(oTableTmp.Children(nCont).Children(2).InnerText) = cNrProcessoTemp Then
                            oTableTmp.Children(nCont).Children(13).Children(0).InvokeMember("click")
                            Exit Sub
                        End If
                    Next
                End If
                ' No table or no match means the request does not exist yet. The run goes to the
                ' substitute LI menu or the new LI menu, depending on bLiSubstitutiva.
                If bLiSubstitutiva = True Then
                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_li_substitutivo.do")
                Else
                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_novo_li.do")
                End If
            Case "/importacaoweb-7/RecuperarRascunhoMenu.do"
                If bInicoPreenchimento = False Then Exit Sub
                Dim cNrProcessoTemp As String
                ' Searches drafts by the processed process number. Timer1 is armed with the "not
                ' found" text before submitting.
                cNrProcessoTemp = LerXML("ID_PROCESSO")
                cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                Mensagem("CONSULTANDO PROCESSO " & cNrProcessoTemp)
                PreencheWebBrowser(WBrowser, "identificacao", cNrProcessoTemp, "value")
                DelayCampo(False)
                cTextoMsgbox = "SOLICITAÇÃO NÃO ENCONTRADA."
                cTextoBotao = "OK"
                DelayCampo(False)
                Timer1.Enabled = True
                WBrowser.Document.GetElementById("enviar").InvokeMember("click")
                DelayCampo(True)
            Case "/importacaoweb-7/AtribuirDadosRascunhoDI.do"
                If Timer1.Enabled = True Then Timer1.Enabled = False
                If bInicoPreenchimento = False Then Exit Sub
                If bPostBack = False Then
                    DelayCampo(False)
                    Dim cNrProcessoTemp As String
                    cNrProcessoTemp = LerXML("ID_PROCESSO")
                    cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                    'Verifica se ja abriu a DI
                    If WBrowser.Document.GetElementById("idDI").GetAttribute("value") <> cNrProcessoTemp Then
                        WBrowser.Navigate((IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/ElaborarDIMenu.do"))
                        Exit Sub
                    ElseIf InStr(WBrowser.Document.GetElementById("botaoExcluir").OuterHtml, "DISPLAY: none", CompareMethod.Binary) > 0 Then
                        If MsgBox("Esta DI foi feita por outro Usuário." & vbCrLf & "Deseja Criar uma solicitação a partir desta?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            WBrowser.Document.GetElementById("btnEditarDI").InvokeMember("click")
                            DelayCampo(False)
                        End If
                        Exit Sub
                    End If
                    ' bPostBack is set before the delete is clicked, and the confirmation text is
                    ' armed on Timer1. A later load of this page while bPostBack is set only
                    ' clears the flag.
                    bPostBack = True
                    cTextoMsgbox = "DESEJA EXCLUIR A SOLICITAÇÃO DE DI " & cNrProcessoTemp & "?"
                    cTextoBotao = "OK"

                    Timer1.Enabled = True
                    WBrowser.Document.GetElementById("btnExcluirRascunho").InvokeMember("click")

                Else
                    bPostBack = False
                End If
            Case "/importacaoweb-7/ExcluirDI.do"
                If bInicoPreenchimento = False Then
                    Exit Sub
                Else
                    If Timer1.Enabled = True Then Timer1.Enabled = False
                    Try
                        ' After a delete, the DI is started again from the blank menu. If Navigate
                        ' throws, the target is kept in strLinkAtual with bClicaBotao set instead.
                        WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/ElaborarDIMenu.do")
                    Catch ex As Exception
                        bClicaBotao = True
                        strLinkAtual = ((IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/ElaborarDIMenu.do"))
                    End Try
                End If


            Case "/li_web-7/liweb_elaborar_solicitacao.do"
                If bInicoPreenchimento = False Then Exit Sub
                If Timer1.Enabled = True Then Timer1.Enabled = False
                ' This LI request page is filled only on a first load, after any pending Timer1 is
                ' stopped.
                If bPostBack = False Then PreencheLI()
            Case "/li_web-7/liweb_menu_consultar_solicitacoes.do"
                If bInicoPreenchimento = False Then Exit Sub
                Dim cNrProcessoTemp As String
                cNrProcessoTemp = LerXML("ID_PROCESSO")
                cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                Mensagem("CONSULTANDO PROCESSO " & cNrProcessoTemp)
                DelayCampo(False)
                DelayCampo(False)
                PreencheWebBrowser(WBrowser, "identificacao", cNrProcessoTemp, "value")
                DelayCampo(False)
                PreencheWebBrowser(WBrowser, "cpfUsuario", cDocumentoUsuario, "value")
                DelayCampo(False)
                cTextoMsgbox = "NENHUM REGISTRO ENCONTRADO."
                cTextoBotao = "OK"
                Timer1.Enabled = True
                WBrowser.Document.GetElementById("enviar").InvokeMember("click")
            Case "/li_web-7/liweb_abrir_li.do"
                DelayCampo(False)
                'Verifica se ja abriu a LI
                Dim cNrProcessoTemp As String
                cNrProcessoTemp = LerXML("ID_PROCESSO")
                cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                ' If the LI id on the page differs from the processed process number, the code
                ' goes to the new LI menu. Otherwise the user is asked whether to copy. Yes clicks
                ' the TABLE_2 button; No ends the run.
                If WBrowser.Document.GetElementById("span_id_licenciamento").OuterText <> cNrProcessoTemp Then
                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/li_web-7/liweb_menu_novo_li.do")
                    Exit Sub
                Else
                    If MsgBox("Esta LI foi feita por outro Usuário." & vbCrLf & "Deseja Criar uma solicitação a partir desta?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        WBrowser.Document.GetElementById("TABLE_2").Children(0).Children(0).Children(1).Children(0).InvokeMember("click")
                        DelayCampo(False)
                    Else
                        bInicoPreenchimento = False
                        bFinalPreenchimento = True
                        Me.Cursor = Cursors.Default
                    End If
                    Exit Sub
                End If
            Case "/importacaoweb-7/RecuperarRascunhoDI.do"
                If bInicoPreenchimento = False Then Exit Sub

                DelayCampo(False)
                ' Same draft search as the LI list. Here the process is compared in column 1 and
                ' the link is in column 5 of "tabListaDI", and Timer1 is stopped once the table
                ' exists.
                If Not IsNothing(WBrowser.Document.GetElementById("tabListaDI")) Then
                    Timer1.Enabled = False
                    Dim oTableTmp As HtmlElement
                    Dim nCont As Integer
                    Dim cNrProcessoTemp As String
                    oTableTmp = WBrowser.Document.GetElementById("tabListaDI").Children(1)
                    cNrProcessoTemp = LerXML("ID_PROCESSO")
                    cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                    For nCont = 0 To oTableTmp.Children.Count - 1
                        If UCase(oTableTmp.Children(nCont).Children(1).InnerText) = cNrProcessoTemp Then
                            oTableTmp.Children(nCont).Children(5).Children(0).InvokeMember("click")
                            Exit Sub
                        End If
                    Next
                End If
                bPostBack = False
                Try
                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/ElaborarDIMenu.do")
                Catch ex As Exception
                    bClicaBotao = True
                    strLinkAtual = ((IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/ElaborarDIMenu.do"))
                End Try
            Case "/li_web-7/liweb_menu_diagnostico_li.do"
                If bInicoPreenchimento = False Then Exit Sub
                ' Fills the transmission number with onblur, then submits with Timer1 armed to
                ' "OK".
                PreencheWebBrowser(WBrowser, "numeroTransmissao", cNrTransmissao, "value", "onblur")
                DelayCampo(False)
                cTextoBotao = "OK"
                Timer1.Enabled = True
                WBrowser.Document.GetElementById("enviar").InvokeMember("click")
            Case "/li_web-7/liweb_diagnostico_li.do"
                Timer1.Enabled = False
                bPostBack = False
                If bInicoPreenchimento = False Then Exit Sub
                ' The diagnostic result is written from the page. In automatic mode the code
                ' returns to the start page for the next job; a manual run ends here.
                GravaXMLRetornoRegistroLI(WBrowser)
                If nTipoPreenchimento = 8 Then FecharPrograma()
                If bModoAutomatico = True Then
                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/siscomexImpweb-7/private_siscomeximpweb_inicio.do")
                End If
                If bModoAutomatico = False Then
                    bInicoPreenchimento = False
                    bFinalPreenchimento = True
                    Mensagem("PREENCHIMENTO FINALIZADO")
                    Me.Cursor = Cursors.Default
                End If
            Case "/li_web-7/liweb_menu_consultar_filtro_li.do"
                If bInicoPreenchimento = False Then Exit Sub
                PreencheWebBrowser(WBrowser, "numeroLI", cNomeArqLI, "value", "onblur")
                DelayCampo(False)
                cTextoBotao = "OK"
                bPostBack = False
                Timer1.Enabled = True
                WBrowser.Document.GetElementById("enviar").InvokeMember("click")
            Case "/li_web-7/liweb_menu_li_substitutivo.do"
                If bInicoPreenchimento = False Then Exit Sub
                Dim cNrLITmp As String
                ' The substitute LI number comes from LI_ORIGEM. If bTeveMsg is set by the time
                ' the click returns, the number is recorded as invalid, the flag is cleared and
                ' the run goes back to the start page.
                cNrLITmp = LerXML("LI_ORIGEM")
                PreencheWebBrowser(WBrowser, "numeroLI", cNrLITmp, "value")
                DelayCampo(False)
                cTextoMsgbox = "NÚMERO DA LI INVÁLIDO."
                cTextoBotao = "OK"
                bPostBack = False
                Timer1.Enabled = True
                WBrowser.Document.GetElementById("enviar").InvokeMember("click")
                If bTeveMsg = True Then
                    bTeveMsg = False
                    GravaXMLErro("NÚMERO DA LI INVÁLIDO " & cNrLITmp)
                    WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/siscomexImpweb-7/private_siscomeximpweb_inicio.do")
                End If
            Case "/li_web-7/liweb_consultar_li_exibir.do"
                If bInicoPreenchimento = False Then Exit Sub
                If Timer1.Enabled = True Then Timer1.Enabled = False
                ' In PDF mode the first load deletes any older file, then prints with the save
                ' timer armed. The file path is strCaminhoXML, then cNomeArqLI, then ".PDF": for
                ' example, "RET\" and "123" give "RET\123.PDF", so the folder string needs its
                ' trailing separator. bBaixaPDF stops a second print.
                If bBaixarPDFLI = True Then
                    If bBaixaPDF = False And bPostBack = False Then
                        If System.IO.File.Exists(strCaminhoXML & cNomeArqLI & ".PDF") Then
                            Kill(strCaminhoXML & cNomeArqLI & ".PDF")
                        End If
                        Mensagem("SALVANDO EXTRATO DA LI " & cNomeArqLI)
                        cTextoBotao = "Sa&lvar"
                        Timer3.Enabled = True
                        bBaixaPDF = True
                        WBrowser.Document.GetElementById("imprimir").InvokeMember("click")
                    End If
                Else
                    ' In XML mode the first load keeps the display HTML in strGetHtml, sets
                    ' bPostBack and clicks "editar". A reload while bPostBack is set only clears
                    ' it.
                    If bPostBack = True Then
                        bPostBack = False
                        Exit Sub
                    End If
                    strGetHtml = WBrowser.DocumentText
                    bPostBack = True
                    WBrowser.Document.GetElementById("editar").InvokeMember("click")
                End If
            Case "/li_web-7/liweb_editar_li.do"
                If bInicoPreenchimento = False Then Exit Sub
                If Timer1.Enabled = True Then Timer1.Enabled = False

                Mensagem("RECUPERANDO ARQUIVO DE LI")
                ' The HTML kept from the display page is loaded into a hidden browser with script
                ' errors suppressed. The loop keeps pausing until that document reports Complete.
                ' The hidden browser and the live edit page are then passed together, and the
                ' hidden one is disposed.
                Dim WebTmp As New WebBrowser
                WebTmp.ScriptErrorsSuppressed = True
                WebTmp.DocumentText = strGetHtml
                Do
                    DelayCampo(False)
                Loop Until WebTmp.ReadyState = WebBrowserReadyState.Complete
                GravaXMLRetornoConsultaLI(WebTmp, WBrowser)
                WebTmp.Dispose()
                If nTotArq = 0 Then
                    FecharPrograma()
                End If
                WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/siscomexImpweb-7/private_siscomeximpweb_inicio.do")
            Case "/dsi-web/ElaborarDIMenu.do"
                ' DSI pages follow the DI pattern: elaborate, find the draft by process number,
                ' then open the matching row or a blank form.
                If bInicoPreenchimento = False Then Exit Sub
                PreencheDSI()
            Case "/dsi-web/RecuperarRascunhoMenu.do"
                If bInicoPreenchimento = False Then Exit Sub
                Dim cNrProcessoTemp As String
                cNrProcessoTemp = LerXML("ID_PROCESSO")
                cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                Mensagem("CONSULTANDO PROCESSO " & cNrProcessoTemp)
                PreencheWebBrowser(WBrowser, "identificacao", cNrProcessoTemp, "value")
                DelayCampo(False)
                cTextoMsgbox = "SOLICITAÇÃO NÃO ENCONTRADA."
                cTextoBotao = "OK"
                Timer1.Enabled = True
                WBrowser.Document.GetElementById("enviar").InvokeMember("click")
            Case "/dsi-web/RecuperarRascunhoDSI.do"
                If bInicoPreenchimento = False Then Exit Sub
                DelayCampo(False)
                ' Column 1 of each "tabListaDI" row holds the process number, and column 5 holds
                ' the link that opens the draft. If nothing matches, the blank DSI menu is opened.
                If Not IsNothing(WBrowser.Document.GetElementById("tabListaDI")) Then
                    Timer1.Enabled = False
                    Dim oTableTmp As HtmlElement
                    Dim nCont As Integer
                    Dim cNrProcessoTemp As String
                    oTableTmp = WBrowser.Document.GetElementById("tabListaDI").Children(1)
                    cNrProcessoTemp = LerXML("ID_PROCESSO")
                    cNrProcessoTemp = TrataProcesso(cNrProcessoTemp)
                    For nCont = 0 To oTableTmp.Children.Count - 1
                        If UCase(oTableTmp.Children(nCont).Children(1).InnerText) = cNrProcessoTemp Then
                            oTableTmp.Children(nCont).Children(5).Children(0).InvokeMember("click")
                            Exit Sub
                        End If
                    Next
                End If
                bPostBack = False
                WBrowser.Navigate(IIf(bModoEmix = True, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/dsi-web/ElaborarDIMenu.do")
            Case "/g33159MT/jsp/logon.jsp"
                Dim N As Integer
                ' Only the first link that calls subForm is used. In bModoUserPass mode the stored
                ' user and password are typed, then Image7 is clicked; otherwise the link itself
                ' is clicked.
                For N = 0 To WBrowser.Document.Links.Count - 1
                    If InStr(WBrowser.Document.Links(N).OuterHtml, "JavaScript:subForm();", CompareMethod.Binary) > 0 Then
                        If bModoUserPass = True Then
                            DelayCampo(False)
                            PreencheWebBrowser(WBrowser, "cpfTemp", strUsuario, "value")
                            DelayCampo(False)
                            PreencheWebBrowser(WBrowser, "senhaTemp", strSenha, "value")
                            DelayCampo(False)
                            WBrowser.Document.GetElementById("Image7").InvokeMember("click")
                        Else
                            WBrowser.Document.Links(N).InvokeMember("click")
                        End If

                        Exit For
                    End If
                Next
            Case "/g36127/jsp/Vazio.jsp"
                ' The return file must exist before anything else. The XML from txtLocalXml is
                ' then loaded into Xml, and the debit page opens at step 1.
                If File.Exists(strCaminhoXML & cNomeArqEstPropria) = False Then
                    MsgBox("Arquivo " & cNomeArqEstPropria & " não encontrado em " & strCaminhoXML, MsgBoxStyle.Critical)
                    FecharPrograma()
                End If
                Xml.Load(txtLocalXml.Text)
                WBrowser.Navigate("https://www.mercante.transportes.gov.br/g36127/servlet/serpro.siscomex.mercante.servlet.MercanteControler?acao=PG-DEBITO&passo=1")
            Case "/g36127/servlet/serpro.siscomex.mercante.servlet.MercanteControler"
                ' Every step of this service shares one path, so the step is worked out from the
                ' page text. nContaItem is the index of the current AFRMM element, and each
                ' outcome adds an AFRMMStruct to aCEMercantes.
                DelayCampo(False)
                If InStr(WBrowser.DocumentText, "Mensagens de Erro", CompareMethod.Binary) > 0 Then
                    Dim cTextoRetorno As String
                    cTextoRetorno = WBrowser.Document.GetElementsByTagName("table")(1).InnerText.ToUpper.Trim
                    Dim strCEMerc As AFRMMStruct
                    strCEMerc = New AFRMMStruct
                    strCEMerc.Processo = LerXML("AFRMM", "", nContaItem, "PROCESSO")
                    strCEMerc.NumeroCE = LerXML("AFRMM", "", nContaItem, "NUMERO_CE")
                    strCEMerc.TextoRetorno = cTextoRetorno
                    aCEMercantes.Add(strCEMerc)
                    nContaItem += 1
                    If nContaItem < Xml.GetElementsByTagName("AFRMM").Count Then
                        bPostBack = False
                        If InStr(cTextoRetorno, "PZ - RECENTEMENTE FOI EFETUADO PEDIDO DE DÉBITO") > 0 Then
                            WBrowser.Document.GetElementsByTagName("input")(9).Focus()
                            DelayCampo(False)
                            WBrowser.Document.GetElementsByTagName("input")(9).InvokeMember("click")
                        End If
                    Else
                        FecharPrograma()
                    End If
                End If
                ' A cleared bPostBack means the current item has not been queried yet, so
                ' ConsultaAFRMM is called. Otherwise the marker text below identifies which result
                ' page this is.
                If bPostBack = False Then
                    Call ConsultaAFRMM()
                Else
                    ' Already-paid result: the seventh table is recorded, then "voltar" moves on
                    ' to the next item, or the program closes after the last one. The marker text,
                    ' including its double space, must match the page exactly.
                    If InStr(WBrowser.DocumentText, "Nesta data, CE-MERCANTE com AFRMM  pago") > 0 Then
                        Dim cTextoRetorno As String
                        cTextoRetorno = WBrowser.Document.GetElementsByTagName("table")(6).InnerText.ToUpper.Trim
                        Dim strCEMerc As AFRMMStruct
                        strCEMerc = New AFRMMStruct
                        strCEMerc.Processo = LerXML("AFRMM", "", nContaItem, "PROCESSO")
                        strCEMerc.NumeroCE = LerXML("AFRMM", "", nContaItem, "NUMERO_CE")
                        strCEMerc.TextoRetorno = cTextoRetorno
                        aCEMercantes.Add(strCEMerc)
                        nContaItem += 1
                        If nContaItem < Xml.GetElementsByTagName("AFRMM").Count Then
                            bPostBack = False
                            WBrowser.Document.GetElementById("voltar").Focus()
                            WBrowser.Document.GetElementById("voltar").InvokeMember("click")
                        Else
                            FecharPrograma()
                        End If
                    ElseIf InStr(WBrowser.DocumentText, "D�bito n�o efetuado") > 0 Then
                        Dim cTextoRetorno As String
                        cTextoRetorno = WBrowser.Document.GetElementsByTagName("table")(1).InnerText.ToUpper.Trim
                        Dim strCEMerc As AFRMMStruct
                        strCEMerc = New AFRMMStruct
                        strCEMerc.Processo = LerXML("AFRMM", "", nContaItem, "PROCESSO")
                        strCEMerc.NumeroCE = LerXML("AFRMM", "", nContaItem, "NUMERO_CE")
                        strCEMerc.TextoRetorno = cTextoRetorno
                        aCEMercantes.Add(strCEMerc)
                        nContaItem += 1
                        ' After a failed debit, the run goes back through "voltar" or, if that
                        ' element is absent, through the fourth input.
                        If nContaItem < Xml.GetElementsByTagName("AFRMM").Count Then
                            bPostBack = False
                            If IsNothing(WBrowser.Document.GetElementById("voltar")) = True Then
                                WBrowser.Document.GetElementsByTagName("input")(3).Focus()
                                DelayCampo(False)
                                WBrowser.Document.GetElementsByTagName("input")(3).InvokeMember("click")
                            Else
                                WBrowser.Document.GetElementById("voltar").Focus()
                                WBrowser.Document.GetElementById("voltar").InvokeMember("click")
                            End If
                        Else
                            FecharPrograma()
                        End If
                    ElseIf InStr(WBrowser.DocumentText, "efetuado com sucesso.") > 0 Then
                        Dim cTextoRetorno As String
                        cTextoRetorno = WBrowser.Document.GetElementsByTagName("table")(1).InnerText.ToUpper.Trim
                        Dim strCEMerc As AFRMMStruct
                        strCEMerc = New AFRMMStruct
                        strCEMerc.Processo = LerXML("AFRMM", "", nContaItem, "PROCESSO")
                        strCEMerc.NumeroCE = LerXML("AFRMM", "", nContaItem, "NUMERO_CE")
                        strCEMerc.TextoRetorno = cTextoRetorno
                        ' A successful debit is read from fixed rows 5 and 7 to 14, second cell
                        ' each. The time is local and zero-padded: for example, hour 9, minute 7,
                        ' second 3 give "09:07:03".
                        strCEMerc.NumeroPedido = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(5).Children(1).InnerText
                        strCEMerc.Consignatario = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(7).Children(1).InnerText
                        strCEMerc.Banco = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(8).Children(1).InnerText
                        strCEMerc.Agencia = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(9).Children(1).InnerText
                        strCEMerc.ContaCorrente = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(10).Children(1).InnerText
                        strCEMerc.ValorAFRMM = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(11).Children(1).InnerText
                        strCEMerc.ValorTarifa = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(12).Children(1).InnerText
                        strCEMerc.ValorTaxaUtilizacaoMercante = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(13).Children(1).InnerText
                        strCEMerc.ValorTotalDebito = WBrowser.Document.All.Item(1).Children(1).Children(2).Children(0).Children(14).Children(1).InnerText
                        strCEMerc.DataHoraPagto = Now.Day.ToString.PadLeft(2, "0") & "/" & Now.Month.ToString.PadLeft(2, "0") & "/" & Now.Year.ToString & " " & Now.Hour.ToString.PadLeft(2, "0") & ":" & Now.Minute.ToString.PadLeft(2, "0") & ":" & Now.Second.ToString.PadLeft(2, "0")
                        aCEMercantes.Add(strCEMerc)
                        DelayCampo(True)
                        ' nContaItem is not advanced here. The receipt image and the release-term
                        ' page that follows both refer to this same item.
                        GravarImagemTela(LerXML("AFRMM", "", nContaItem, "ARQ_RECIBO"))
                        DelayCampo(True)
                        WBrowser.Navigate("https://www.mercante.transportes.gov.br/g36127/servlet/serpro.siscomex.mercante.servlet.MercanteControler?acao=KCE-LIB&passo=2&itemInicial=&tipoConsulta=L&titulo=Conhecimento+%3E+BL+%3E+Consulta+de+NIC+e+Emiss%E3o+de+Termo+de+Libera%E7%E3o&consulta=&indTipoTrafego=&nrCeMercante=" & LerXML("AFRMM", "", nContaItem, "NUMERO_CE"))
                    ElseIf InStr(WBrowser.DocumentText, "ConhecimentoTermoDeLiberacao") > 0 Then
                        DelayCampo(True)
                        ' The release term is saved under the receipt name with the
                        ' "TERMO_LIBERACAO_" prefix. Only after that does nContaItem move on and
                        ' the debit page restart for the next item.
                        GravarImagemTela("TERMO_LIBERACAO_" & LerXML("AFRMM", "", nContaItem, "ARQ_RECIBO"))
                        nContaItem += 1
                        If nContaItem < Xml.GetElementsByTagName("AFRMM").Count Then
                            bPostBack = False
                            DelayCampo(False)
                            WBrowser.Navigate("https://www.mercante.transportes.gov.br/g36127/servlet/serpro.siscomex.mercante.servlet.MercanteControler?acao=PG-DEBITO&passo=1")
                        Else
                            FecharPrograma()
                        End If
                        Exit Sub
                    Else
                        ' The payment form is filled from the current item. The confirmation text
                        ' is armed on Timer1 before "pagar" is clicked. If there is no "pagar"
                        ' button, only an error message is shown.
                        If IsNothing(WBrowser.Document.GetElementById("pagar")) = False Then
                            PreencheWebBrowser(WBrowser, "cdBanco", LerXML("AFRMM", "", nContaItem, "BANCO"), "value")
                            DelayCampo(False)
                            PreencheWebBrowser(WBrowser, "cdAgencia", LerXML("AFRMM", "", nContaItem, "AGENCIA"), "value")
                            DelayCampo(False)
                            PreencheWebBrowser(WBrowser, "cdContaCorrente", LerXML("AFRMM", "", nContaItem, "CONTA"), "value")
                            DelayCampo(False)
                            WBrowser.Document.GetElementById("pagar").Focus()
                            cTextoMsgbox = "CONFIRMA PAGAMENTO DO CE-MERCANTE " & LerXML("AFRMM", "", nContaItem, "NUMERO_CE")
                            cTextoBotao = "OK"
                            Timer1.Enabled = True
                            WBrowser.Document.GetElementById("pagar").InvokeMember("click")
                        Else
                            MsgBox("Retornou tela inválida. Entre em contato com a Contoso Sistemas.", MsgBoxStyle.Critical, "verificar desenvolvimento")
                        End If
                    End If

                End If
            Case "/pmerecebimento/rotinas.do" 'https://portal1.suframa.gov.br/pmerecebimento/rotinas.do
                ' The first load asks the user to log in and sets bPostBack. After that, a load
                ' whose page text contains "Enviar PLI" opens the send page and clears the flag. A
                ' load without that text does nothing.
                If bPostBack = False Then
                    MsgBox("Informe o Login e Senha e clique no botão para continuar.", MsgBoxStyle.Information, "Envio arquivo PLI Suframa")
                    bPostBack = True
                    Exit Sub
                Else
                    If WBrowser.DocumentText.IndexOf("Enviar PLI") <> -1 Then
                        WBrowser.Navigate("https://portal1.suframa.gov.br/pmerecebimento/enviarpli.do")
                        bPostBack = False
                        Exit Sub
                    End If
                End If
            Case "/pmerecebimento/enviarpli.do"
                ' First load: every input of type file is clicked, with a wait after each, while
                ' Timer2 is armed with "&Abrir". The form is then submitted. A later load shows
                ' the "ERROR" text if that element exists; otherwise it saves the return file
                ' through Timer3.
                If bPostBack = False Then
                    bPostBack = True
                    Mensagem("SELECIONANDO ARQUIVO " & cNomeArqEstPropria & " PARA ENVIO")
                    cTextoBotao = "&Abrir"
                    Timer2.Enabled = True

                    'Selecionar o arquivo
                    Dim InputElements As HtmlElementCollection = WBrowser.Document.GetElementsByTagName("input")
                    For Each element As HtmlElement In InputElements
                        If element.GetAttribute("type").Equals("file") Then
                            element.InvokeMember("click")
                            DelayCampo(True)
                        End If
                    Next

                    Mensagem("ENVIANDO ARQUIVO " & cNomeArqEstPropria)
                    WBrowser.Document.GetElementById("btnEnviarpli").InvokeMember("click")
                Else
                    If Not IsNothing(WBrowser.Document.GetElementById("ERROR")) Then

                        MsgBox(WBrowser.Document.GetElementById("ERROR").InnerText, MsgBoxStyle.Critical, "Erro - Envio arquivo PLI Suframa")
                        Exit Sub
                    End If

                    Mensagem("SALVANDO ARQUIVO DE RETORNO")
                    cTextoBotao = "Sa&lvar"
                    Timer3.Enabled = True
                    WBrowser.Document.GetElementById("executarRedirecionarSucesso").InvokeMember("click")
                End If
            Case "/recaptcha/api2/bframe"
                ' The challenge frame is left for the user to solve by hand, and the certificate
                ' is chosen afterwards.
                MsgBox("Por favor clique em NÃO SOU UM ROBÔ e depois selecione o certificado digital correto.", MsgBoxStyle.Information)
            Case "/portal/"

                ' LocalPath drops the "#" fragment, so every route of the portal lands on this
                ' case. Comparing the full URL redirects only from the root route.
                If e.Url.ToString = "https://portalunico.siscomex.gov.br/portal/#/" Then
                    WBrowser.Navigate("https://portalunico.siscomex.gov.br/duimp/#/elaborar-duimp")
                End If
                Exit Sub
            Case "/duimp/"

                ' If "idInterveniente" is not there yet, there is one longer wait. The fixed value
                ' is written into its first grandchild.
                If IsNothing(WBrowser.Document.GetElementById("idInterveniente")) Then DelayCampo(True)

                Dim valor As String = "11.222.333/0001-81"
                WBrowser.Document.GetElementById("idInterveniente").Children(0).Children(0).Focus()
                WBrowser.Document.GetElementById("idInterveniente").Children(0).Children(0).InnerText = valor
                'adiciona a chamado do FILTRO
                DelayCampo(False)
                ' SendKeys sends to whichever window is active, so the form must have focus. ENTER
                ' runs the field's filter, and the space after the textarea is set makes the page
                ' register the new value.
                SendKeys.SendWait("{ENTER}")
                'delay para o foco no campo
                DelayCampo(True)

                WBrowser.Document.GetElementsByTagName("textarea").Item(0).Focus()

                DelayCampo(False)
                WBrowser.Document.GetElementsByTagName("textarea").Item(0).SetAttribute("value", "teste de descrição. " & vbCrLf & "Textos da proxima linha da observação")

                'aplica novamente o delay para gerar o evento
                DelayCampo(False)
                SendKeys.SendWait(" ")

                DelayCampo(False)


            Case Else
                ' Unknown pages just pause. In debug mode the path is shown, which tells a
                ' maintainer which Case string a new page needs.
                DelayCampo(False)
                If bDebug = True Then
                    MsgBox(e.Url.LocalPath)
                End If
        End Select
    End Sub
End Class
