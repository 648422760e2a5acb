''' <summary>
''' Shared state of one run, read and set by the form and by the page handlers, and the helpers
''' that work on the XML files and on the browser.
''' </summary>
Module modGlobal

    Public strCaminhoXML As String = ""
    Public cLinkSiscomex As String = ""
    Public bModoEmix As Boolean
    Public bDebug As Boolean
    Public nTipoPreenchimento As Integer
    Public bModoAutomatico As Boolean
    Public bRegistrar As Boolean
    Public bInicoPreenchimento As Boolean
    Public bFinalPreenchimento As Boolean
    Public bClicaBotao As Boolean
    Public strLinkAtual As String = ""
    Public strOndeEstou As String = ""
    Public ncontaClick As Integer
    Public cTextoMsgbox As String = ""
    Public cTextoBotao As String = ""
    Public cNomeArqEstPropria As String
    Public cNomeArqLI As String = ""
    Public cNomeLote As String = ""
    Public aArqsLI() As String
    Public nContaArq As Integer
    Public nTotArq As Integer
    Public cNrTransmissao As String = ""
    Public nTentativas As Integer
    Public nTempoEspera As Integer
    Public nTimeOutPucomex As Integer = 100000
    Public cTipoDeclaracao As String = ""
    Public cNomeUsuario As String = ""
    Public cDocumentoUsuario As String = ""
    Public BrowserVer As Integer
    Public bLiSubstitutiva As Boolean
    Public bBaixarPDFLI As Boolean
    Public bModoUserPass As Boolean
    Public strUsuario As String = ""
    Public strSenha As String = ""
    Public nContaItem As Integer
    Public aCEMercantes As New List(Of frmPreenchimento.AFRMMStruct)
    Public Xml As New XmlDocument
    Public xmlNodeAdicoes As XmlNode
    Public xmlNodePagamentos As XmlNode

    Public Const WM_SETTEXT As Integer = &HC
    Public Const WM_GETTEXT As Integer = &HD
    Public Const WM_GETTEXTLENGTH As Integer = &HE
    Public Const WM_CLOSE As Integer = &H10
    Public Const BM_CLICK As Integer = &HF5
    Public Const GW_HWNDNEXT As Integer = 2
    Public Const GW_CHILD As Integer = 5
    Public Const SW_HIDE As Integer = 0

    Public Declare Auto Function FindWindow Lib "user32" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr
    Public Declare Auto Function FindWindowEx Lib "user32" (ByVal hWndParent As IntPtr, ByVal hWndChildAfter As IntPtr, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpszClass As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpszWindow As String) As IntPtr
    Public Declare Auto Function GetWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal uCmd As Integer) As IntPtr
    ' The text forms take wParam As Long, so that a call with lParam Nothing picks the number form.
    Public Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
    Public Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Long, ByVal lParam As StringBuilder) As IntPtr
    Public Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Long, <MarshalAs(UnmanagedType.LPTStr)> ByVal lParam As String) As IntPtr
    Public Declare Auto Function SendNotifyMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    Public Declare Auto Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Public Declare Auto Function SetActiveWindow Lib "user32" (ByVal hWnd As IntPtr) As IntPtr

    ''' <summary>
    ''' With no strNode the node is the nIndice-th strTag of the file; NODE_ADICOES and
    ''' NODE_PAGAMENTOS take the nIndice-th child of those nodes. strSubTag, or strTag under a
    ''' node, names the child that is read. Anything missing gives strDefault.
    ''' </summary>
    Public Function LerXML(ByVal strTag As String, Optional ByVal strNode As String = "", Optional ByVal nIndice As Integer = 0, Optional ByVal strSubTag As String = "", Optional ByVal strDefault As String = "", Optional ByVal nTamanho As Integer = 0) As String
        Dim xmlNo As XmlNode = Nothing
        Select Case strNode
            Case ""
                xmlNo = Xml.GetElementsByTagName(strTag)(nIndice)
            Case "NODE_ADICOES"
                If Not IsNothing(xmlNodeAdicoes) Then xmlNo = xmlNodeAdicoes.ChildNodes(nIndice)
            Case "NODE_PAGAMENTOS"
                If Not IsNothing(xmlNodePagamentos) Then xmlNo = xmlNodePagamentos.ChildNodes(nIndice)
        End Select
        If Not IsNothing(xmlNo) Then
            If strSubTag <> "" Then
                xmlNo = xmlNo(strSubTag)
            ElseIf strNode <> "" Then
                xmlNo = xmlNo(strTag)
            End If
        End If
        If IsNothing(xmlNo) Then Return strDefault
        If nTamanho > 0 Then Return Left(xmlNo.InnerText, nTamanho)
        Return xmlNo.InnerText
    End Function

    ''' <summary>
    ''' Loads the file into Xml. By hand, the root (DI, LI or DSI) sets nTipoPreenchimento.
    ''' </summary>
    Public Function AbreXML(ByVal strArquivo As String) As Boolean
        Try
            Xml = New XmlDocument
            Xml.Load(strArquivo)
        Catch ex As Exception
            If bModoAutomatico Then
                GravaXMLErro("ERRO AO ABRIR O ARQUIVO " & strArquivo & ": " & ex.Message)
            Else
                MsgBox("Erro ao abrir o arquivo " & strArquivo & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            End If
            Return False
        End Try
        xmlNodeAdicoes = Xml.GetElementsByTagName("ADICOES")(0)
        bLiSubstitutiva = (LerXML("LI_ORIGEM") <> "")
        If Not bModoAutomatico Then
            Select Case Xml.DocumentElement.Name
                Case "DI"
                    nTipoPreenchimento = 3
                Case "LI"
                    nTipoPreenchimento = 1
                Case "DSI"
                    nTipoPreenchimento = 4
            End Select
        End If
        Return True
    End Function

    Public Function TrataProcesso(ByVal strProcesso As String) As String
        Return strProcesso.Trim.ToUpper
    End Function

    ''' <summary>
    ''' Waits while the window keeps handling its messages: a short pause, or a longer one.
    ''' </summary>
    Public Sub DelayCampo(ByVal bEspera As Boolean)
        Dim dFim As Date = Now.AddMilliseconds(IIf(bEspera, 2000, 500))
        Do While Now < dFim
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub PreencheWebBrowser(ByVal wb As WebBrowser, ByVal strId As String, ByVal strValor As String, ByVal strAtributo As String, Optional ByVal strEvento As String = "", Optional ByVal bFoco As Boolean = False)
        Dim elemento As HtmlElement = wb.Document.GetElementById(strId)
        If IsNothing(elemento) Then Exit Sub
        If bFoco Then elemento.Focus()
        elemento.SetAttribute(strAtributo, strValor)
        If strEvento <> "" Then elemento.RaiseEvent(strEvento)
    End Sub

    Public Sub StringBarraFinal(ByRef strCaminho As String, ByVal bBarra As Boolean)
        If strCaminho.EndsWith("\") Then strCaminho = strCaminho.Substring(0, strCaminho.Length - 1)
        If bBarra Then strCaminho &= "\"
    End Sub

    ''' <summary>
    ''' Lists the names, without folder, of the .xml files in strCaminhoXML.
    ''' </summary>
    Public Sub EncheComboXML(ByVal cbo As ComboBox)
        cbo.Items.Clear()
        If Not System.IO.Directory.Exists(strCaminhoXML) Then Exit Sub
        Dim aArquivos() As String = System.IO.Directory.GetFiles(strCaminhoXML)
        Array.Sort(aArquivos)
        For Each strArquivo As String In aArquivos
            If System.IO.Path.GetExtension(strArquivo).ToUpper = ".XML" Then cbo.Items.Add(System.IO.Path.GetFileName(strArquivo))
        Next
    End Sub

    ''' <summary>
    ''' Adds an ERRO element, dated, to strCaminhoXML &amp; "ERRO.XML": the answer of an automatic
    ''' run to its caller.
    ''' </summary>
    Public Sub GravaXMLErro(ByVal strErro As String)
        Dim strArquivo As String = strCaminhoXML & "ERRO.XML"
        Dim xmlErro As New XmlDocument
        If System.IO.File.Exists(strArquivo) Then
            xmlErro.Load(strArquivo)
        Else
            xmlErro.AppendChild(xmlErro.CreateElement("ERROS"))
        End If
        Dim xmlNo As XmlElement = AdicionaNo(xmlErro.DocumentElement, "ERRO", strErro)
        xmlNo.SetAttribute("DATA", Now.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        xmlErro.Save(strArquivo)
    End Sub

    ''' <summary>
    ''' Ends the program. An AFRMM run first writes the outcome of each CE (aCEMercantes) to
    ''' RET_X.XML, X being cNomeArqEstPropria without extension: an AFRMM element each, a child
    ''' per field.
    ''' </summary>
    Public Sub FecharPrograma()
        If aCEMercantes.Count > 0 Then
            Dim xmlRetorno As New XmlDocument
            Dim xmlRaiz As XmlNode = xmlRetorno.AppendChild(xmlRetorno.CreateElement("RETORNO"))
            For Each estCE As frmPreenchimento.AFRMMStruct In aCEMercantes
                Dim xmlCE As XmlElement = AdicionaNo(xmlRaiz, "AFRMM", "")
                For Each campo As Reflection.FieldInfo In GetType(frmPreenchimento.AFRMMStruct).GetFields()
                    AdicionaNo(xmlCE, campo.Name, campo.GetValue(estCE) & "")
                Next
            Next
            xmlRetorno.Save(strCaminhoXML & "RET_" & System.IO.Path.GetFileNameWithoutExtension(cNomeArqEstPropria) & ".XML")
        End If
        End
    End Sub

    Public Sub VerificarArquivoSalvo(ByVal strArquivo As String)
        Do Until System.IO.File.Exists(strArquivo)
            DelayCampo(False)
        Loop
    End Sub

    ''' <summary>
    ''' Saves the page's text to RET_X.XML, X being cNomeArqLI without extension or, with no LI
    ''' file, cNrTransmissao.
    ''' </summary>
    Public Sub GravaXMLRetornoRegistroLI(ByVal wb As WebBrowser)
        Dim xmlRetorno As New XmlDocument
        Dim xmlRaiz As XmlNode = xmlRetorno.AppendChild(xmlRetorno.CreateElement("RETORNO"))
        AdicionaNo(xmlRaiz, "NR_TRANSMISSAO", cNrTransmissao)
        AdicionaNo(xmlRaiz, "TEXTO", wb.Document.Body.InnerText)
        xmlRetorno.Save(strCaminhoXML & "RET_" & IIf(cNomeArqLI = "", cNrTransmissao, System.IO.Path.GetFileNameWithoutExtension(cNomeArqLI)) & ".XML")
    End Sub

    ''' <summary>
    ''' Saves the LI in the leaf form that PreencheLI fills from: NR_LI, SITUACAO (the query page's
    ''' text) and one element per input, select and textarea of the edit page, named by its id.
    ''' </summary>
    Public Sub GravaXMLRetornoConsultaLI(ByVal wbConsulta As WebBrowser, ByVal wbLI As WebBrowser)
        Dim xmlRetorno As New XmlDocument
        Dim xmlRaiz As XmlNode = xmlRetorno.AppendChild(xmlRetorno.CreateElement("LI"))
        AdicionaNo(xmlRaiz, "NR_LI", cNomeArqLI)
        AdicionaNo(xmlRaiz, "SITUACAO", wbConsulta.Document.Body.InnerText)
        For Each strTipo As String In {"input", "select", "textarea"}
            For Each elemento As HtmlElement In wbLI.Document.GetElementsByTagName(strTipo)
                If elemento.Id <> "" Then AdicionaNo(xmlRaiz, elemento.Id, elemento.GetAttribute("value"))
            Next
        Next
        xmlRetorno.Save(strCaminhoXML & cNomeArqLI & ".XML")
    End Sub

    Private Function AdicionaNo(ByVal xmlPai As XmlNode, ByVal strNome As String, ByVal strTexto As String) As XmlElement
        Dim xmlNo As XmlElement = xmlPai.OwnerDocument.CreateElement(strNome)
        If strTexto <> "" Then xmlNo.InnerText = strTexto
        xmlPai.AppendChild(xmlNo)
        Return xmlNo
    End Function

End Module
