' Reads and writes keys in Windows INI files through the kernel32 profile-string API. When no file
' is given, the file is an INI named after the application in its startup folder. LerINI writes a
' non-empty default back through GravarIni, so the key exists after the first read.
Imports System
Imports System.Text
Imports System.Runtime.InteropServices
Module modLerInis

    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, ByVal lpKeyName As [String], ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As [String]) As Integer

    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal lpAppName As [String], ByVal lpKeyName As String, ByVal lpString As [String], ByVal lpFileName As [String]) As Integer

    Public Function LerINI(ByVal strSecao As String, ByVal strCampo As String, Optional ByVal strDefault As String = "", Optional ByVal strFile As String = "") As String
        ' The 500-character buffer and the matching nSize cap each value read.
        Dim sb As New System.Text.StringBuilder(500)
        Dim nLength As Integer
        Dim strNomeArquivoInteiro As String
        If strFile = "" Then
            strNomeArquivoInteiro = nomeArquivoINI()
        Else
            strNomeArquivoInteiro = strFile
        End If

        If strDefault = "" Then
            nLength = GetPrivateProfileString(strSecao, strCampo, "", sb, 500, strNomeArquivoInteiro)
        Else
            nLength = GetPrivateProfileString(strSecao, strCampo, strDefault, sb, 500, strNomeArquivoInteiro)
            ' Also true when the key already holds the default text, which just rewrites it; e.g.
            ' default "5" with the key missing returns "5" and writes Campo=5.
            If sb.ToString = Trim(strDefault) Then
                Call GravarIni(strSecao, strCampo, strDefault, strNomeArquivoInteiro)
            End If
        End If

        Return sb.ToString
    End Function

    Public Sub GravarIni(ByVal strSecao As String, ByVal strCampo As String, ByVal strValor As String, Optional ByVal strFile As String = "")
        Dim strNomeArquivoInteiro As String
        If strFile = "" Then
            strNomeArquivoInteiro = nomeArquivoINI()
        Else
            strNomeArquivoInteiro = strFile
        End If
        Dim retorno As Integer = WritePrivateProfileString(strSecao, strCampo, strValor, strNomeArquivoInteiro)
    End Sub

    ''' <summary>
    ''' Both public routines call this only when strFile is empty.
    ''' </summary>
    Private Function nomeArquivoINI() As String
        Dim NomeArquivo As String = Application.StartupPath
        ' Example: StartupPath "C:\App" and ProductName "Foo" give "C:\App\Foo.ini".
        NomeArquivo = NomeArquivo & "\" & Application.ProductName & ".ini"
        Return NomeArquivo
    End Function
End Module
