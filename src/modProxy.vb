Imports System.Runtime.InteropServices
Public Class modProxy
    ''' <summary>
    ''' SetLastError lets a False return be explained afterwards through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("wininet.dll", EntryPoint:="InternetSetOption", SetLastError:=True)>
    Private Shared Function InternetSetOption(ByVal hInternet As IntPtr, ByVal dwOption As Int32, ByVal lpBuffer As IntPtr, ByVal lpdwBufferLength As Int32) As Boolean
    End Function

    ''' <summary>
    ''' StructureToPtr copies fields in declaration order, so this order must match the native
    ''' INTERNET_PROXY_INFO layout: access type, proxy string pointer, bypass string pointer.
    ''' </summary>
    Structure Struct_INTERNET_PROXY_INFO
        Public dwAccessType As Int32
        Public proxy As IntPtr
        Public proxyBypass As IntPtr
    End Structure

    Const INTERNET_OPTION_PROXY As Int32 = 38
    Const INTERNET_OPEN_TYPE_PROXY As Int32 = 3

    Public Sub UseProxy(ByVal strProxy As String)
        Dim intptrStruct As IntPtr
        Dim boolReturnValue As Boolean
        Dim structIPI As Struct_INTERNET_PROXY_INFO

        structIPI.dwAccessType = INTERNET_OPEN_TYPE_PROXY
        structIPI.proxy = Marshal.StringToHGlobalAnsi(strProxy)
        structIPI.proxyBypass = Marshal.StringToHGlobalAnsi("local")

        ' The buffer size follows pointer width: 4+4+4 = 12 bytes in a 32-bit process, and 4 plus
        ' 4 padding plus 8+8 = 24 bytes in a 64-bit one.
        intptrStruct = Marshal.AllocCoTaskMem(Marshal.SizeOf(structIPI))
        Marshal.StructureToPtr(structIPI, intptrStruct, True)

        ' Passing IntPtr.Zero as the handle applies the proxy setting to the whole process rather
        ' than to one WinINet session.
        boolReturnValue = InternetSetOption(IntPtr.Zero, INTERNET_OPTION_PROXY, intptrStruct, Marshal.SizeOf(structIPI))
        ' InternetSetOption keeps its own copy, so the buffers are freed.
        Marshal.FreeCoTaskMem(intptrStruct)
        Marshal.FreeHGlobal(structIPI.proxy)
        Marshal.FreeHGlobal(structIPI.proxyBypass)
    End Sub
End Class
