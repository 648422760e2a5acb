''' <summary>
''' Checks that LerINI returns a missing key's default and writes it to the file, since the later
''' read with an empty default still gets 30000. It also checks that GravarIni replaces an existing
''' value and that an absent section gives the default.
''' </summary>
Public Class TesteINI
    <Fact>
    Public Sub LerINIGravaOPadraoQueFaltaEGravarIniTrocaOValor()
        Dim strPasta As String = NovaPasta()
        File.WriteAllText(Path.Combine(strPasta, "MelsaVia.ini"), "[CONFIGURACAO]" & vbLf & "DEBUG=FALSE" & vbLf)
        ' The program names its INI file with "\", as nomeArquivoINI does.
        Dim strArquivo As String = strPasta & "\MelsaVia.ini"

        Assert.Equal("30000", LerINI("CONFIGURACAO", "TEMPO_ESPERA", "30000", strArquivo))
        GravarIni("CONFIGURACAO", "DEBUG", "TRUE", strArquivo)

        Assert.Equal("TRUE", LerINI("CONFIGURACAO", "DEBUG", "FALSE", strArquivo))
        Assert.Equal("30000", LerINI("CONFIGURACAO", "TEMPO_ESPERA", "", strArquivo))
        Assert.Equal("", LerINI("OUTRA", "DEBUG", "", strArquivo))
    End Sub
End Class
