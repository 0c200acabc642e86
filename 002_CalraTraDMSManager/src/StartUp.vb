''' <summary>
''' The program's start: CalraTraDMSManager.exe DMSPath ProfilePath PlaylistFolder [PlaylistFolder...]
''' </summary>
Public Module StartUp
    Public Sub Main(ByVal Args() As String)
        If Args.Length < 3 Then
            Console.WriteLine("Usage: CalraTraDMSManager.exe DMSPath ProfilePath PlaylistFolder [PlaylistFolder...]")
            Environment.ExitCode = 1
            Exit Sub
        End If

        Dim Window As New SkinnableGUI
        Dim OverAllProgressLabel As New Label With {.Top = 10, .Left = 10, .Width = 460}
        Dim OverAllProgressBar As New ProgressBar With {.Top = 35, .Left = 10, .Width = 460}
        Dim CurrentProgressLabel As New Label With {.Top = 70, .Left = 10, .Width = 460}
        Dim CurrentProgressBar As New ProgressBar With {.Top = 95, .Left = 10, .Width = 460}
        Dim TinyProgressBar As New ProgressBar With {.Top = 125, .Left = 10, .Width = 460, .Height = 8}
        Window.Text = "CalraTra DMS Manager"
        Window.ClientSize = New Drawing.Size(480, 145)
        Window.Controls.AddRange(New Control() {OverAllProgressLabel, OverAllProgressBar, CurrentProgressLabel, CurrentProgressBar, TinyProgressBar})
        Window.Show()

        Dim Playlists As New Collection
        For Each PlaylistFolder As String In Args.Skip(2)
            Dim Playlist As New Album(Application.StartupPath)
            Playlist.Name = New IO.DirectoryInfo(PlaylistFolder).Name
            Playlist.ReadTracks(PlaylistFolder, False)
            Playlists.Add(Playlist)
        Next

        ' A build that fails ends with 1
        If Not New DMSDatabase().BuildDMSDatabases(Args(0), Args(1), Playlists, Application.StartupPath, OverAllProgressLabel, OverAllProgressBar, _
                                                   CurrentProgressLabel, CurrentProgressBar, TinyProgressBar, "", 0, 22050) Then Environment.ExitCode = 1
        Window.Close()
    End Sub
End Module
