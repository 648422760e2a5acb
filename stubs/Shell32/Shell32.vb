''' <summary>
''' Stand-in for the Windows Shell COM library (Shell32), which this machine lacks: only the
''' members that RequestPUComex calls, unzipping with System.IO.Compression. A folder path is a
''' Folder to copy into; a .zip path is a Folder whose Items are its file entries.
''' </summary>
Public Class Shell
    Public Function [NameSpace](ByVal vDir As Object) As Folder
        Return New Folder(CStr(vDir))
    End Function
End Class

Public Class Folder
    Private ReadOnly strCaminho As String

    Friend Sub New(ByVal strCaminho As String)
        Me.strCaminho = strCaminho
    End Sub

    Public Function Items() As List(Of FolderItem)
        Dim aItens As New List(Of FolderItem)
        Using zip As ZipArchive = ZipFile.OpenRead(strCaminho)
            For Each entrada As ZipArchiveEntry In zip.Entries
                If entrada.Name <> "" Then aItens.Add(New FolderItem(strCaminho, entrada.FullName))
            Next
        End Using
        Return aItens
    End Function

    ''' <summary>
    ''' Extracts the item into this folder, replacing a file of the same name; vOptions (no
    ''' dialog, replace silently) is what the stand-in always does.
    ''' </summary>
    Public Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing)
        Dim item As FolderItem = vItem
        Using zip As ZipArchive = ZipFile.OpenRead(item.strZip)
            zip.GetEntry(item.strEntrada).ExtractToFile(Path.Combine(strCaminho.TrimEnd("\"c, "/"c), item.Name), True)
        End Using
    End Sub
End Class

Public Class FolderItem
    Friend ReadOnly strZip As String
    Friend ReadOnly strEntrada As String

    Friend Sub New(ByVal strZip As String, ByVal strEntrada As String)
        Me.strZip = strZip
        Me.strEntrada = strEntrada
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Path.GetFileName(strEntrada)
        End Get
    End Property
End Class
