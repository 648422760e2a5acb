''' <summary>
''' Test helper: a new empty folder under the system's temporary folder.
''' </summary>
Module Pastas
    Function NovaPasta() As String
        Dim strPasta As String = Path.Combine(Path.GetTempPath(), "MelsaVia" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strPasta)
        Return strPasta
    End Function
End Module
