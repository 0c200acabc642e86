Imports System.Text

Public Class DMSManagerTests
    ' Rock: a.wav (Alpha, Zed, First), b.wav (Beta, Abba, Second); Jazz: c.wav (Gamma, Zed, First)
    Private Shared Function MakePlaylistFolders() As String
        Dim Folder As String = NewWorkFolder()
        MakeTaggedWav("E:/Rock/a.wav", "Alpha", "Zed", "First")
        MakeTaggedWav("E:/Rock/b.wav", "Beta", "Abba", "Second")
        MakeTaggedWav("E:/Jazz/c.wav", "Gamma", "Zed", "First")
        Return Folder
    End Function

    <Fact>
    Public Sub BuildDMSDatabasesWritesTheDatabasesOfTwoPlaylists()
        MakePlaylistFolders()
        Dim Playlists As New Collection
        For Each Name As String In {"Rock", "Jazz"}
            Dim Playlist As New Album("") With {.Name = Name, .AlbumGenre = Name}
            Playlist.ReadTracks("E:/" & Name, False)
            Playlists.Add(Playlist)
        Next
        Dim Window As New Form
        Dim Labels() As Label = {New Label, New Label}
        Dim Bars() As ProgressBar = {New ProgressBar, New ProgressBar, New ProgressBar}
        Window.Controls.AddRange(Labels)
        Window.Controls.AddRange(Bars)

        Assert.True(New DMSDatabase().BuildDMSDatabases("E:", "E:/Profile", Playlists, "", Labels(0), Bars(0), Labels(1), Bars(1), Bars(2), "", 0, 22050))

        Dim Record1 As String = "/dos/data/Rock/a.wav" & vbTab & "Alpha" & vbTab & "Zed" & vbTab & "Rock" & vbTab & "Rock" & vbTab & "1" & vbTab & "E:/Rock/a.wav" & vbTab & "1" & vbTab & vbCrLf
        Dim Database As String = Encoding.UTF8.GetString(IO.File.ReadAllBytes("E:/tracks.db"))
        Assert.StartsWith(Record1, Database)
        Dim Record2Length As Integer = Database.IndexOf("/dos/data/Jazz") - Record1.Length
        Assert.Equal({3, 0, Record1.Length, Record1.Length + Record2Length}, ReadIntegers("E:/tracks.idx"))
        ' c.wav: playlist 2 position 1; genre Jazz (1) position 1; artist Zed (2) position 2; album First (1) position 2
        Assert.Equal({2, 1, 1, 1, 2, 2, 1, 2}, ReadIntegers("E:/tracks.dat").Skip(16).ToArray())
        Assert.Equal({1, 2}, ReadIntegers("E:/Profile/P0.idx"))
        Assert.Equal({2, 1}, ReadIntegers("E:/Profile/num_tracks.db"))
        Assert.Equal({1, 3}, ReadIntegers("E:/Profile/Artists/2.idx"))
        Dim Alpha() As Integer = Enumerable.Repeat(-1, 26).ToArray()
        Alpha(0) = 0 : Alpha(25) = 1
        Assert.Equal(Alpha, ReadIntegers("E:/Profile/Artists/alpha.db"))
        For Each Name As String In {"First", "Second", "Abba", "Zed", "Rock", "Jazz"}
            Assert.True(IO.File.Exists("E:/TTS/" & Name & ".wav"), Name)
        Next

        ' A full drive: tracks.db can't be written, and the build fails
        IO.Directory.CreateDirectory("F:")
        Process.Start("ln", "-s /dev/full F:/tracks.db").WaitForExit()
        Assert.False(New DMSDatabase().BuildDMSDatabases("F:", "F:/Profile", Playlists, "", Labels(0), Bars(0), Labels(1), Bars(1), Bars(2), "", 0, 22050))
    End Sub

    <Fact>
    Public Sub ReadTracksReadsTheTaggedFilesOfAFolderInNameOrder()
        MakePlaylistFolders()
        IO.File.WriteAllText("E:/Rock/notes.txt", "not audio")
        Dim Playlist As New Album("") With {.Name = "Rock"}
        Playlist.ReadTracks("", False)
        Assert.Equal(0, Playlist.Tracks.Count)

        Playlist.ReadTracks("E:/Rock", True)
        Playlist.ReadTracks("", True)
        Assert.Equal(2, Playlist.Tracks.Count)
        Dim Second As Track = Playlist.Tracks("rock\B.WAV")
        Assert.Equal({"Beta", "Abba", "Second", "2"}, {Second.TrackTitle, Second.TrackArtist, Second.TrackAlbumName, CStr(Second.TrackPosition)})
        Assert.True(Second.Modified)
    End Sub

    <Fact>
    Public Sub WriteTagsWritesWhatReadTagsReads()
        NewWorkFolder()
        MakeTaggedWav("a.wav", "Old", "Old", "Old")
        Dim Written As New Track("", "Key") With {.TrackDMSLocation = "a.wav", .TrackTitle = "Alpha", .TrackArtist = "Zed", .TrackAlbumName = "First"}
        Written.WriteTags()

        Dim Read As New Track("", "Key") With {.TrackDMSLocation = "a.wav"}
        Read.ReadTags(False)
        Assert.Equal({"Alpha", "Zed", "First"}, {Read.TrackTitle, Read.TrackArtist, Read.TrackAlbumName})
    End Sub

    <Fact>
    Public Sub TrackKeepsItsKeyAndLocationRules()
        Dim Blank As New Track("", "Rock")
        Dim Err As Exception = Assert.Throws(Of Exception)(Function() Blank.ModifyKey(""))
        Assert.Equal("The track title is missing." & vbCrLf & "Blank album keys are not allowed.", Err.Message)
        Assert.Equal("Rock", Blank.TrackAlbumName)

        NewWorkFolder()
        IO.File.WriteAllText("a.wav", "")
        IO.File.WriteAllText("b.wav", "")
        Dim Original As New Track("", "Rock") With {.TrackTitle = "Alpha", .TrackDMSLocation = "a.wav"}
        Original.TrackDMSLocation = "b.wav"
        Assert.Equal("a.wav", Original.RelativeLocation)
        Assert.Equal("Alpha", Original.Phonetic)
        Assert.Equal("Jazz\b.wav", Original.ModifyKey("Jazz"))

        Dim Copy As Track = Original.Clone("Pop")
        Assert.Equal({"Pop\b.wav", "Pop", "Alpha", "a.wav"}, {Copy.TrackKey, Copy.TrackAlbumName, Copy.TrackTitle, Copy.RelativeLocation})
    End Sub

    <Fact>
    Public Sub TrackCollectionFindsTracksByKeyAndIndex()
        Dim Tracks As New TrackCollection
        Dim First As New Track("", "A"), Second As New Track("", "B")
        Tracks.Add(First, "Rock\a.wav")
        Tracks.Add(Second)
        Assert.Same(First, Tracks("ROCK\A.WAV"))
        Assert.Same(Second, Tracks(1))
        Assert.Null(Tracks(2))
        Assert.Equal(New Track() {First, Second}, Tracks.Cast(Of Track)().ToArray())
    End Sub

    <Fact>
    Public Sub SkinnableGUIHandsByRefValuesBackToTheCaller()
        Dim GUI As New SkinnableGUI
        Dim Replacement As New Collection
        AddHandler GUI.SynchProgress_Changed, Sub(P As Long, T As Long, N As Long, A As String, Name As String, ByRef CancelSynch As Boolean) CancelSynch = True
        AddHandler GUI.SynchRequest_SynchMediaPlaylist, Sub(ByRef MediaPlaylist As Collection) MediaPlaylist = Replacement
        Dim Cancel As Boolean = False
        Dim Playlist As New Collection
        GUI.SynchProgressChanged(1, 1, 2, "Album", "Track", Cancel)
        GUI.SynchRequestPlaylist(Playlist)
        Assert.True(Cancel)
        Assert.Same(Replacement, Playlist)
    End Sub

    <Fact>
    Public Sub PhoneticDictionaryReplacesTheWordsItLists()
        Assert.Equal("A C D C featuring Dee Jay Cool", New PhoneticDictionary().GetPhonetics("ac/dc Feat DJ Cool"))
    End Sub

    <Fact>
    Public Sub TheStartBuildsTheDatabasesOfItsPlaylistFolders()
        MakePlaylistFolders()
        StartUp.Main({"E:", "E:/Profile", "E:/Rock", "E:/Jazz"})
        Assert.Equal({2, 1}, ReadIntegers("E:/Profile/num_tracks.db"))
        Assert.True(IO.File.Exists("E:/TTS/Zed.wav"))

        ' A DMS path that isn't there fails the build; too few arguments print the usage
        For Each Args() As String In {New String() {"F:", "F:/Profile", "E:/Rock"}, New String() {"E:", "E:/Profile"}}
            StartUp.Main(Args)
            Assert.Equal(1, Environment.ExitCode)
            Environment.ExitCode = 0
        Next
    End Sub
End Class
