''' <summary>
''' Exercises the XML helpers of modGlobal on files in fresh temporary folders: listing a folder,
''' opening a file with and without automatic mode, logging errors and reading values through
''' LerXML. The tests set the shared module fields directly, such as strCaminhoXML, bModoAutomatico
''' and xmlNodePagamentos. Each test resets bModoAutomatico before it ends, so the mode does not
''' carry into other tests.
''' </summary>
Public Class TesteXML
    ''' <summary>
    ''' Two AFRMM siblings, two ADICAO under ADICOES, and under PAGAMENTOS a CONTA followed by a
    ''' PAGAMENTO, so indices 0 and 1 under NODE_PAGAMENTOS reach different element kinds.
    ''' </summary>
    Private Const DI As String =
        "<DI><ID_PROCESSO> di-0001 </ID_PROCESSO>" &
        "<AFRMM><NUMERO_CE>111</NUMERO_CE></AFRMM><AFRMM><NUMERO_CE>222</NUMERO_CE></AFRMM>" &
        "<ADICOES><ADICAO><NR_LI>LI1</NR_LI></ADICAO><ADICAO><NR_LI>LI2</NR_LI></ADICAO></ADICOES>" &
        "<PAGAMENTOS><CONTA><NR_BANCO>001</NR_BANCO></CONTA><PAGAMENTO><VALOR>10.5</VALOR></PAGAMENTO></PAGAMENTOS></DI>"

    Private Function NovoArquivo(ByVal strPasta As String, ByVal strNome As String, ByVal strTexto As String) As String
        File.WriteAllText(Path.Combine(strPasta, strNome), strTexto)
        Return Path.Combine(strPasta, strNome)
    End Function

    <Fact>
    Public Sub ListaSoOsNomesDosXMLDaPasta()
        Dim strPasta As String = NovaPasta()
        NovoArquivo(strPasta, "b.xml", DI)
        NovoArquivo(strPasta, "A.XML", DI)
        NovoArquivo(strPasta, "nota.txt", "")
        Directory.CreateDirectory(Path.Combine(strPasta, "sub"))
        NovoArquivo(Path.Combine(strPasta, "sub"), "c.xml", DI)
        Dim cbo As New ComboBox

        ' GetFiles does not descend, so sub\c.xml stays out; the extension is compared in upper
        ' case, so both A.XML and b.xml are listed and nota.txt is not.
        strCaminhoXML = strPasta
        StringBarraFinal(strCaminhoXML, True)
        EncheComboXML(cbo)

        Assert.Equal(strPasta & "\", strCaminhoXML)
        Assert.Equal({"A.XML", "b.xml"}, cbo.Items.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub AbreXMLTiraOTipoDaRaizEALiSubstitutivaDeLI_ORIGEM()
        Dim strPasta As String = NovaPasta()
        ' Only in this mode does the root element set nTipoPreenchimento.
        bModoAutomatico = False

        Assert.True(AbreXML(NovoArquivo(strPasta, "di.xml", DI)))
        Assert.Equal(3, nTipoPreenchimento)
        Assert.False(bLiSubstitutiva)
        ' With strSubTag empty under a node, strTag names the child read: NR_LI of the second
        ' ADICAO.
        Assert.Equal("LI2", LerXML("NR_LI", "NODE_ADICOES", 1, "", "", 0))

        Assert.True(AbreXML(NovoArquivo(strPasta, "li.xml", "<LI><LI_ORIGEM>123</LI_ORIGEM></LI>")))
        Assert.Equal(1, nTipoPreenchimento)
        Assert.True(bLiSubstitutiva)

        ' In automatic mode the type comes from the command line.
        bModoAutomatico = True
        ' No root maps to 9, so the value can only survive if AbreXML leaves it as it was.
        nTipoPreenchimento = 9
        Assert.True(AbreXML(NovoArquivo(strPasta, "dsi.xml", "<DSI/>")))
        Assert.Equal(9, nTipoPreenchimento)
        bModoAutomatico = False
    End Sub

    <Fact>
    Public Sub AbreXMLDeArquivoQuebradoDevolveFalseEGravaOErroNoModoAutomatico()
        Dim strPasta As String = NovaPasta()
        strCaminhoXML = strPasta & "\"
        bModoAutomatico = True

        ' The truncated document fails to load, so AbreXML logs the error to ERRO.XML in
        ' strCaminhoXML instead of showing a message box.
        Assert.False(AbreXML(NovoArquivo(strPasta, "quebrado.xml", "<DI><ID_PROCESSO>")))
        bModoAutomatico = False

        Dim xmlErro As New XmlDocument
        xmlErro.Load(Path.Combine(strPasta, "ERRO.XML"))
        Assert.Contains("quebrado.xml", xmlErro.SelectSingleNode("/ERROS/ERRO").InnerText)
    End Sub

    <Fact>
    Public Sub GravaXMLErroAcrescentaUmErroDatadoAoArquivo()
        Dim strPasta As String = NovaPasta()
        strCaminhoXML = strPasta & "\"

        GravaXMLErro("FALHA DE ACESSO")
        ' The second call loads the existing file and appends, so the two errors come out in call
        ' order.
        GravaXMLErro("LOTE NÃO PROCESSADO 123")

        Dim xmlErro As New XmlDocument
        xmlErro.Load(Path.Combine(strPasta, "ERRO.XML"))
        Dim aErros As XmlNodeList = xmlErro.SelectNodes("/ERROS/ERRO")
        Assert.Equal(2, aErros.Count)
        Assert.Equal("FALHA DE ACESSO", aErros(0).InnerText)
        Assert.Equal("LOTE NÃO PROCESSADO 123", aErros(1).InnerText)
        ' DATA uses dd/MM/yyyy HH:mm:ss with the invariant culture.
        Assert.Matches("^\d{2}/\d{2}/\d{4} \d{2}:\d{2}:\d{2}$", aErros(1).Attributes("DATA").Value)
    End Sub

    <Fact>
    Public Sub LerXMLLeCadaTipoDeNoEDevolveOPadraoQuandoFalta()
        Dim strPasta As String = NovaPasta()
        ' AbreXML sets xmlNodeAdicoes but leaves xmlNodePagamentos as it was, hence the assignment
        ' that follows.
        Assert.True(AbreXML(NovoArquivo(strPasta, "di.xml", DI)))
        ' As VoltarDI.do sets it before reading the payments.
        xmlNodePagamentos = Xml.GetElementsByTagName("PAGAMENTOS").Item(0)

        ' " di-0001 " is trimmed and upper-cased to "DI-0001".
        Assert.Equal("DI-0001", TrataProcesso(LerXML("ID_PROCESSO")))
        Assert.Equal("222", LerXML("AFRMM", "", 1, "NUMERO_CE"))
        Assert.Equal("LI1", LerXML("ADICAO", "NODE_ADICOES", 0, "NR_LI"))
        Assert.Equal("001", LerXML("CONTA", "NODE_PAGAMENTOS", 0, "NR_BANCO"))
        Assert.Equal("10.5", LerXML("PAGAMENTO", "NODE_PAGAMENTOS", 1, "VALOR"))
        Assert.Equal("10.5", LerXML("VALOR", "NODE_PAGAMENTOS", 1))
        ' nTamanho 2 cuts "111" to "11".
        Assert.Equal("11", LerXML("AFRMM", "", 0, "NUMERO_CE", "", 2))

        ' Index 2 past the two ADICAO children yields no node, so the default comes back instead
        ' of an exception.
        Assert.Equal("", LerXML("NR_LI", "NODE_ADICOES", 2, "", "", 0))
        Assert.Equal("SEM", LerXML("AFRMM", "", 2, "NUMERO_CE", "SEM"))
        Assert.Equal("SEM", LerXML("AFRMM", "", 0, "BANCO", "SEM"))
        ' The first PAGAMENTOS child is CONTA, which has no VALOR.
        Assert.Equal("SEM", LerXML("PAGAMENTO", "NODE_PAGAMENTOS", 0, "VALOR", "SEM"))
    End Sub
End Class
