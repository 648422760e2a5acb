''' <summary>
''' Test helper: an SMTP listener on 127.0.0.1 for one connection, recording the client's commands
''' and message. strRespostaRcpt answers each RCPT TO.
''' </summary>
Public Class ServidorSMTP
    Implements IDisposable

    ''' <summary>
    ''' Port 0 has the system pick a free port; Porta reads the chosen one from LocalEndpoint, which
    ''' works because the constructor calls Start first.
    ''' </summary>
    Private ReadOnly listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Private ReadOnly tarefa As Threading.Tasks.Task
    Public ReadOnly Comandos As New List(Of String)
    Public Mensagem As String = ""

    Public Sub New(Optional ByVal strRespostaRcpt As String = "250 OK")
        listener.Start()
        ' Start comes before the task, so the port already accepts a connection when the
        ' constructor returns; Atender then runs on a pool thread and fills Comandos and Mensagem
        ' there.
        tarefa = Threading.Tasks.Task.Run(Sub() Atender(strRespostaRcpt))
    End Sub

    Public ReadOnly Property Porta As Integer
        Get
            Return CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        End Get
    End Property

    Private Sub Atender(ByVal strRespostaRcpt As String)
        Using cliente As Net.Sockets.TcpClient = listener.AcceptTcpClient()
            cliente.ReceiveTimeout = 10000
            Dim leitor As New StreamReader(cliente.GetStream(), Text.Encoding.ASCII)
            Dim escritor As New StreamWriter(cliente.GetStream(), Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            escritor.WriteLine("220 localhost")
            Dim strLinha As String = leitor.ReadLine()
            Do Until strLinha Is Nothing
                Comandos.Add(strLinha)
                ' The verb is the text before the first space or colon: "RCPT TO:<a@b>" gives RCPT
                ' and "MAIL FROM:<a@b>" gives MAIL, so every verb but RCPT, DATA and QUIT gets 250
                ' OK.
                Select Case strLinha.Split(" "c, ":"c)(0).ToUpper
                    Case "RCPT"
                        escritor.WriteLine(strRespostaRcpt)
                    Case "DATA"
                        escritor.WriteLine("354 fim com .")
                        Dim sb As New Text.StringBuilder
                        strLinha = leitor.ReadLine()
                        ' Body lines are kept, each ending in CRLF, up to the lone "." line, which
                        ' is not stored.
                        Do Until strLinha = "."
                            sb.AppendLine(strLinha)
                            strLinha = leitor.ReadLine()
                        Loop
                        Mensagem = sb.ToString
                        escritor.WriteLine("250 OK")
                    Case "QUIT"
                        escritor.WriteLine("221 fim")
                        Exit Do
                    Case Else
                        escritor.WriteLine("250 OK")
                End Select
                strLinha = leitor.ReadLine()
            Loop
        End Using
    End Sub

    ''' <summary>Waits until the client has closed its connection.</summary>
    Public Sub Esperar()
        ' The wait is capped at 10 seconds and its result is ignored, so the caller goes on even
        ' if the session is still open.
        tarefa.Wait(10000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
