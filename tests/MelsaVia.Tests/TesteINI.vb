Public Class TesteINI
    <Fact>
    Public Sub LerINIGravaOPadraoEGravarIniTrocaOValor()
        Dim strPasta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strPasta)
        File.WriteAllText(Path.Combine(strPasta, "MelsaVia.ini"), "[CONFIGURACAO]" & vbLf & "DEBUG=FALSE" & vbLf)
        Dim strArquivo As String = strPasta & "\MelsaVia.ini"

        Assert.Equal("30000", LerINI("CONFIGURACAO", "TEMPO_ESPERA", "30000", strArquivo))
        GravarIni("CONFIGURACAO", "DEBUG", "TRUE", strArquivo)

        Assert.Equal("TRUE", LerINI("CONFIGURACAO", "DEBUG", "FALSE", strArquivo))
        Assert.Equal("30000", LerINI("CONFIGURACAO", "TEMPO_ESPERA", "", strArquivo))
        Assert.Equal("", LerINI("OUTRA", "DEBUG", "", strArquivo))
    End Sub
End Class
