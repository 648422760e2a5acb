''' <summary>
''' Holds the addressing, subject, body and body-format flag of one e-mail message, together with
''' the SMTP host, port, SSL flag and login credentials used to send it.
''' </summary>
Public Class Email
    Public Property origem As String
    Public Property destino As String
    Public Property copia As String
    Public Property copiaOculta As String
    Public Property assunto As String
    Public Property mensagem As String
    Public Property bodyhtml As Boolean
    Public Property usuario As String
    Public Property senha As String
    Public Property host As String
    Public Property porta As Integer
    Public Property ssl As Boolean
    Public Property AnexosEmail As String
End Class
