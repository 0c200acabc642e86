Public Module FilePaths
    ''' <summary>Creates the folder Path (a Windows path ending in "\") when it is missing.</summary>
    Public Sub EnsureFilePathExists(ByVal Path As String)
        IO.Directory.CreateDirectory(Path.Replace("\"c, IO.Path.DirectorySeparatorChar))
    End Sub
End Module
