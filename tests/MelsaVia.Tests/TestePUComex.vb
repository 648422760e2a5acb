''' <summary>
''' Serves a zip holding RETORNO.XML over one loopback HTTP exchange and calls the form's private
''' RequestPUComex through reflection against that URL. The test expects the zipped file's text back
''' and the folder in strCaminhoXML left empty.
''' </summary>
Public Class TestePUComex
    ''' <summary>Answers one HTTP request on 127.0.0.1 with a zip holding RETORNO.XML.</summary>
    Private Function ServirZip(ByVal listener As Net.Sockets.TcpListener, ByVal strRetorno As String) As Threading.Tasks.Task
        Dim aZip As Byte()
        Using ms As New MemoryStream
            ' The archive must be disposed before ms.ToArray, because ZipArchive writes its
            ' central directory on dispose; the inner Using closes the entry stream first.
            Using zip As New Compression.ZipArchive(ms, Compression.ZipArchiveMode.Create)
                Using escritor As New StreamWriter(zip.CreateEntry("RETORNO.XML").Open())
                    escritor.Write(strRetorno)
                End Using
            End Using
            aZip = ms.ToArray()
        End Using
        Return Threading.Tasks.Task.Run(
            Sub()
                Using cliente As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                    Dim leitor As New StreamReader(cliente.GetStream(), Text.Encoding.ASCII)
                    ' Request lines are read up to the blank line that ends the headers; the
                    ' request itself is not checked.
                    Do Until leitor.ReadLine() = ""
                    Loop
                    ' Content-Length and Connection: close each let the client know where the body
                    ' ends.
                    Dim aCabecalho As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/zip" & vbCrLf &
                        "Content-Length: " & aZip.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    cliente.GetStream().Write(aCabecalho, 0, aCabecalho.Length)
                    cliente.GetStream().Write(aZip, 0, aZip.Length)
                End Using
            End Sub)
    End Function

    <Fact>
    Public Sub RespostaZipEDescompactadaNaPastaEDevolveOTextoDoArquivo()
        Dim strPasta As String = NovaPasta()
        strCaminhoXML = strPasta & "\"
        cNomeArqEstPropria = "di01.xml"
        Dim strRetorno As String = "<RETORNO><SITUACAO>Declaração registrada nº 26/0001234-5</SITUACAO></RETORNO>"
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim tarefa As Threading.Tasks.Task = ServirZip(listener, strRetorno)
        Dim strUrl As String = "http://127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port & "/"

        ' The method is non-public, so it is found with NonPublic Or Instance binding and invoked
        ' on a new form; the Object it returns becomes the String compared below.
        Dim strOut As String = GetType(frmPreenchimento).GetMethod("RequestPUComex", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(New frmPreenchimento, {"GET", strUrl, "token", "csrf", "perfil", ""})
        tarefa.Wait(10000)
        listener.Stop()

        Assert.Equal(strRetorno, strOut)
        ' Any file the call extracted or saved in the folder must be gone by the time it returns.
        Assert.Empty(Directory.GetFiles(strPasta))
    End Sub
End Class
