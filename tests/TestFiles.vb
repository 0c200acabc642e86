<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Temporary folders and small tagged audio files for the tests.</summary>
Public Module TestFiles
    ''' <summary>A new empty folder, made the current folder so that a folder "E:" in it stands for drive E:.</summary>
    Public Function NewWorkFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "calratra-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        Return Folder
    End Function

    Public Sub MakeTaggedWav(ByVal FilePath As String, ByVal Title As String, ByVal Artist As String, ByVal AlbumName As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(FilePath)))
        Using Sox As Process = Process.Start(New ProcessStartInfo("sox", "-n -r 8000 -c 1 """ & FilePath & """ synth 0.1 sine 440") With {.UseShellExecute = False})
            Sox.WaitForExit()
        End Using
        Call New Track("", "") With {.TrackDMSLocation = FilePath, .TrackTitle = Title, .TrackArtist = Artist, .TrackAlbumName = AlbumName}.WriteTags()
    End Sub

    ''' <summary>The file's bytes read as 4-byte little-endian integers.</summary>
    Public Function ReadIntegers(ByVal FilePath As String) As Integer()
        Dim Bytes() As Byte = IO.File.ReadAllBytes(FilePath)
        Return Enumerable.Range(0, Bytes.Length \ 4).Select(Function(I) BitConverter.ToInt32(Bytes, I * 4)).ToArray()
    End Function
End Module
