' Drives a WebBrowser control through web forms, filling page elements from an XML document and
' reporting progress through Mensagem. Load reads ini settings and command-line arguments, fills
' the XML combo box and navigates to a first page chosen by mode and fill type. PreencheDI fills
' the declaration header and hands on to retornaAdicoes, which picks the next step for additions.
' PreencheAdicoes fills one addition per call and advances nContaAdicao, so additions are handled
' strictly in order. PreencheDI, PreencheAdicoes and PreencheLI reach the page through
' PreencheCamposXML, and bPostBack is raised around steps that submit or navigate.
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class frmPreenchimento
    Inherits System.Windows.Forms.Form

    Friend WithEvents WBrowser As System.Windows.Forms.WebBrowser

    ''' <summary>
    ''' Set True while a step here clicks, submits or navigates; retornaAdicoes clears it at its
    ''' end, but PreencheLI and ConsultaAFRMM leave it set.
    ''' </summary>
    Dim bPostBack As Boolean
    ''' <summary>
    ''' Zero-based index into the children of xmlNodeAdicoes; PreencheAdicoes increments it after
    ''' filling, so retornaAdicoes then works with the next addition.
    ''' </summary>
    Dim nContaAdicao As Integer

    ''' <summary>
    ''' When True, retornaAdicoes opens an existing row of tblAdicoes instead of including a new
    ''' addition.
    ''' </summary>
    Dim bConsultaAdicao As Boolean
    Dim bTemLI As Boolean

    ''' <summary>
    ''' Clicks the additions tab, then either opens row nContaAdicao, includes an addition by LI
    ''' number, includes a blank addition, or goes back to the declaration when tblAdicoes has a
    ''' single child element.
    ''' </summary>
    Private Sub retornaAdicoes()

        bPostBack = True
        DelayCampo(False)
        WBrowser.Document.GetElementById("idH2tab7").Children(0).InvokeMember("click")
        DelayCampo(False)
        If (bConsultaAdicao = True) Then
            DelayCampo(False)
            If WBrowser.Document.GetElementById("tblAdicoes").Children.Count = 1 Then
                Try
                    ' If Navigate throws, the same address is stored in strLinkAtual with
                    ' bClicaBotao set instead.
                    WBrowser.Navigate(IIf(bModoEmix, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/VoltarDI.do?pg=default#")
                Catch ex As Exception
                    bClicaBotao = True
                    strLinkAtual = (IIf(bModoEmix, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/VoltarDI.do?pg=default#")
                End Try
            Else
                ' Row nContaAdicao of the table's second child is used, so with index 0 the first
                ' child row's fourth cell is clicked; the index must follow the row order on the
                ' page.
                WBrowser.Document.GetElementById("tblAdicoes").Children(1).Children(nContaAdicao).Children(3).Children(0).InvokeMember("click")
            End If
        Else
            ' An empty NR_LI for the current addition means it is included without an LI.
            bTemLI = (LerXML("NR_LI", "NODE_ADICOES", nContaAdicao, "", "", 0) <> "")  ' Pos Carga

            If bTemLI Then
                ' Order matters: the selector's onchange runs first, then the LI number is
                ' entered, then the include button is clicked.
                PreencheWebBrowser(WBrowser, "selectAdicao", "1", "value", "onchange", True)
                DelayCampo(False)
                PreencheWebBrowser(WBrowser, "numeroLi", LerXML("NR_LI", "NODE_ADICOES", nContaAdicao, "", "", 0), "value", "", True)
                DelayCampo(False)
                WBrowser.Document.GetElementById("btnIncluirAdicao").InvokeMember("click")

            Else
                If WBrowser.Document.GetElementById("tblAdicoes").Children.Count = 1 Then
                    Try
                        WBrowser.Navigate(IIf(bModoEmix, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/VoltarDI.do?pg=default#")
                    Catch ex As Exception
                        bClicaBotao = True
                        strLinkAtual = (IIf(bModoEmix, "acesso.siscomexnet.com.br", cLinkSiscomex) & "/importacaoweb-7/VoltarDI.do?pg=default#")
                    End Try
                Else
                    ' The no-LI path uses btnIncAdicao, a different id from the button of the LI
                    ' path.
                    WBrowser.Document.GetElementById("btnIncAdicao").InvokeMember("click")
                End If
            End If
        End If
        DelayCampo(False)
        ' Cleared only after the final delay, so bPostBack stays True through every branch above.
        bPostBack = False
    End Sub

    Dim frmMsgFixa As Form

    ''' <summary>
    ''' Settings from MelsaVia.ini, then the command line of an automatic run
    ''' (TIPO [ARQUIVO [NUMERO [REGISTRAR]]]), then the first page.
    ''' </summary>
    Private Sub frmPreenchimento_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        cLinkSiscomex = LerINI("CONFIGURACAO", "LINK_SISCOMEX", "https://www1c.siscomex.receita.fazenda.gov.br")
        strCaminhoXML = LerINI("CONFIGURACAO", "CAMINHO_XML", Application.StartupPath)
        bModoEmix = CBool(LerINI("CONFIGURACAO", "MODO_EMIX", "FALSE"))
        bDebug = CBool(LerINI("CONFIGURACAO", "DEBUG", "FALSE"))
        nTempoEspera = CInt(LerINI("CONFIGURACAO", "TEMPO_ESPERA", "30000"))
        bBaixarPDFLI = CBool(LerINI("CONFIGURACAO", "BAIXAR_PDF_LI", "FALSE"))
        strUsuario = LerINI("CONFIGURACAO", "USUARIO")
        strSenha = LerINI("CONFIGURACAO", "SENHA")
        ' A non-empty USUARIO switches to user/password mode.
        bModoUserPass = (strUsuario <> "")

        Dim aArgumentos() As String = Environment.GetCommandLineArgs()
        If aArgumentos.Length > 1 Then
            ' Any argument makes the run automatic; CInt throws if the first one is not numeric.
            nTipoPreenchimento = CInt(aArgumentos(1))
            bModoAutomatico = True
            If aArgumentos.Length > 2 AndAlso aArgumentos(2) <> "" Then
                Dim strArquivo As String = aArgumentos(2)
                ' The file's folder replaces CAMINHO_XML, and its name is later selected in
                ' cboXml.
                strCaminhoXML = System.IO.Path.GetDirectoryName(strArquivo)
                cNomeArqEstPropria = System.IO.Path.GetFileName(strArquivo)
                txtLocalXml.Text = strArquivo
                ' For types 1 and 9 a .TXT file is a batch: one XML name or LI number a line.
                If (nTipoPreenchimento = 1 Or nTipoPreenchimento = 9) And System.IO.Path.GetExtension(strArquivo).ToUpper = ".TXT" Then
                    cNomeLote = System.IO.Path.GetFileNameWithoutExtension(strArquivo)
                    ' Blank lines are dropped; nTotArq is the last index, so three names give
                    ' indexes 0 to 2 with nTotArq 2, and a single file gives 0.
                    aArqsLI = Array.FindAll(System.IO.File.ReadAllLines(strArquivo), Function(strLinha) strLinha.Trim <> "")
                    nTotArq = aArqsLI.Length - 1
                Else
                    aArqsLI = {cNomeArqEstPropria}
                    nTotArq = 0
                End If
            End If
            If aArgumentos.Length > 3 Then cNrTransmissao = aArgumentos(3)
            If aArgumentos.Length > 4 Then bRegistrar = (aArgumentos(4).ToUpper = "REGISTRAR")
        End If

        BrowserVer = WBrowser.Version.Major
        StringBarraFinal(strCaminhoXML, True)
        ' In an automatic run the text box keeps the full file path set above.
        If Not bModoAutomatico Then txtLocalXml.Text = strCaminhoXML
        EncheComboXML(cboXml)
        ' FindStringExact returns -1 for a name not in the list, which leaves no item selected.
        If Not IsNothing(cNomeArqEstPropria) Then cboXml.SelectedIndex = cboXml.FindStringExact(cNomeArqEstPropria)

        ' EMIX mode shows WBEmix and hides WBrowser; otherwise types 13 and 15 open their own
        ' portals and every other type opens the certificate login page.
        If bModoEmix Then
            WBrowser.Visible = False
            WBEmix.Visible = True
            WBEmix.Navigate("acesso.siscomexnet.com.br/view/Certificado.aspx")
        ElseIf nTipoPreenchimento = 13 Then
            WBrowser.Navigate("https://www.mercante.transportes.gov.br/g33159MT/jsp/logon.jsp")
        ElseIf nTipoPreenchimento = 15 Then
            WBrowser.Navigate("https://portal1.suframa.gov.br/pmerecebimento/rotinas.do")
        Else
            WBrowser.Navigate(cLinkSiscomex & "/siscomexImpweb-7/login_cert.jsp")
        End If
    End Sub

    ''' <summary>
    ''' Shows the text in lblMensagem or, while the form is hidden in automatic runs, in a small
    ''' fixed window.
    ''' </summary>
    Public Sub Mensagem(ByVal strTexto As String)
        lblMensagem.Text = strTexto
        ' The fixed window is built once and reused; DoEvents processes pending messages so it can
        ' paint during long synchronous steps.
        If Me.Visible Then Exit Sub
        If IsNothing(frmMsgFixa) Then
            frmMsgFixa = New Form With {.Text = Me.Text, .Size = New Size(420, 90), .FormBorderStyle = FormBorderStyle.FixedToolWindow, .StartPosition = FormStartPosition.CenterScreen, .ControlBox = False, .TopMost = True, .ShowInTaskbar = False}
            frmMsgFixa.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
        End If
        ' Controls(0) is the label added when the window was built.
        frmMsgFixa.Controls(0).Text = strTexto
        frmMsgFixa.Show()
        Application.DoEvents()
    End Sub

    Public Sub FechaMsgFixa()
        If IsNothing(frmMsgFixa) Then Exit Sub
        frmMsgFixa.Close()
        ' Reset so the next hidden Mensagem builds a new window, since a closed form cannot be
        ' shown again.
        frmMsgFixa = Nothing
    End Sub

    ''' <summary>
    ''' When the page header no longer shows the user's document, the user is read again at the
    ''' start page.
    ''' </summary>
    Public Sub VerificaUsuario(ByVal strTexto As String)
        ' Clearing both values makes the user be read again.
        If InStr(strTexto, cDocumentoUsuario) = 0 Then
            cNomeUsuario = ""
            cDocumentoUsuario = ""
        End If
    End Sub

    Private Sub PreencheDI()
        ' The same processed number fills idDI and the progress message.
        Dim cNrProcessoTemp As String = TrataProcesso(LerXML("ID_PROCESSO"))
        Mensagem("PREENCHENDO DI " & cNrProcessoTemp)
        PreencheWebBrowser(WBrowser, "idDI", cNrProcessoTemp, "value", "", True)
        DelayCampo(False)
        PreencheCamposXML(Xml.DocumentElement, "")
        retornaAdicoes()
    End Sub

    ''' <summary>
    ''' Fills addition nContaAdicao; timerScriptErrros then saves it, which brings VoltarDI.do.
    ''' </summary>
    Private Sub PreencheAdicoes()
        ' & binds looser than +, so index 0 is shown as addition 1.
        Mensagem("PREENCHENDO ADIÇÃO " & nContaAdicao + 1)
        ' NR_LI is excluded because retornaAdicoes enters it through numeroLi.
        PreencheCamposXML(xmlNodeAdicoes.ChildNodes(nContaAdicao), "NR_LI")
        nContaAdicao += 1
        ' The click counter restarts and strOndeEstou marks that an addition page is being
        ' handled.
        ncontaClick = 0
        strOndeEstou = "ADICAO"
    End Sub

    ''' <summary>
    ''' Fills the LI page and sends it; liweb_diagnostico_li.do, the page that follows, writes the return.
    ''' </summary>
    Private Sub PreencheLI()
        bPostBack = True
        Mensagem("PREENCHENDO LI " & TrataProcesso(LerXML("ID_PROCESSO")))
        PreencheCamposXML(Xml.DocumentElement, "")
        ' bPostBack stays True after this click; nothing here clears it.
        WBrowser.Document.GetElementById("enviar").InvokeMember("click")
    End Sub

    Private Sub ConsultaAFRMM()
        ' The CE number is read from AFRMM item nContaItem.
        Dim cNrCE As String = LerXML("AFRMM", "", nContaItem, "NUMERO_CE")
        Mensagem("CONSULTANDO CE-MERCANTE " & cNrCE)
        PreencheWebBrowser(WBrowser, "nrCeMercante", cNrCE, "value")
        bPostBack = True
        ' Submits the page's first form directly rather than clicking a button.
        WBrowser.Document.Forms(0).InvokeMember("submit")
    End Sub

    ''' <summary>
    ''' Each leaf element under xmlNo, but strIgnorar, fills the page element whose id is its name.
    ''' </summary>
    Private Sub PreencheCamposXML(ByVal xmlNo As XmlNode, ByVal strIgnorar As String)
        For Each xmlCampo As XmlNode In xmlNo.ChildNodes
            ' Only elements without child elements qualify; an element named X with text 5 sets
            ' the value of page element X to 5, and names with no matching id are skipped.
            If xmlCampo.NodeType = XmlNodeType.Element AndAlso IsNothing(xmlCampo.SelectSingleNode("*")) AndAlso xmlCampo.Name <> strIgnorar AndAlso Not IsNothing(WBrowser.Document.GetElementById(xmlCampo.Name)) Then
                PreencheWebBrowser(WBrowser, xmlCampo.Name, xmlCampo.InnerText, "value")
                DelayCampo(False)
            End If
        Next
    End Sub

End Class
