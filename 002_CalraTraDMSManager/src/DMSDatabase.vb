' Turns a collection of playlists into binary and tab-separated index files under a device folder
' and a profile folder, plus a spoken recording of each group name. BuildDMSDatabases stores the
' caller's progress controls, paths and speech settings, then WriteTrackIndexes drives the build.
' It loads every playlist's tracks and has WriteTracksDB number each track, group it by album,
' artist and genre, and write tracks.db with the per-group files. It then writes tracks.idx from
' the returned record offsets. WriteTracksDat comes last because it needs the unique IDs and
' groupings built earlier. All members share state through fields, so a build must start from
' BuildDMSDatabases, which resets the groupings.
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class DMSDatabase

#Region "Private Variables & Enums"
    Private m_DatabaseType As PhatNoiseDatabaseType
    Private m_Name As String = ""
    Private m_Directory As String = ""
    Private m_SQLDatabase As New Finisar.SQLite.SQLiteConnection

    Private m_FileMode As PhatNoiseFileMode
    ''' <summary>
    ''' Album objects in the caller's order; a playlist's 1-based position here is its playlist
    ''' number in tracks.dat, and playlist n gets the index file Pn-1.idx.
    ''' </summary>
    Private m_Playlists As Collection
    ''' <summary>
    ''' Groupings filled by WriteTracksDB and enumerated through Values; the 1-based position of a
    ''' group in that enumeration is its number in n.idx and in tracks.dat.
    ''' </summary>
    Private m_Albums As Albums
    Private m_Artists As Artists
    Private m_Genres As Genres
    Private m_ApplicationPath As String = ""
    Private m_ProfilePath As String = ""
    Private m_DMSPath As String = ""
    ''' <summary>
    ''' Progress controls belong to the caller and are only borrowed; every write step updates them,
    ''' so all five must be set, and the labels must have a parent, before any private method runs.
    ''' </summary>
    Private m_OverAllProgressLabel As Label = Nothing
    Private m_CurrentProgressLabel As Label = Nothing
    Private m_OverAllProgressBar As ProgressBar = Nothing
    Private m_CurrentProgressBar As ProgressBar = Nothing
    Private m_TinyProgressBar As ProgressBar = Nothing
    ''' <summary>
    ''' Speech settings passed unchanged to the speech generator for each announcement file that
    ''' doesn't exist yet.
    ''' </summary>
    Private m_TTSVoice As String = ""
    Private m_TTSRate As Integer = 0
    Private m_TTSFormat As Integer = 0
#End Region

    Public Enum PhatNoiseDatabaseType
        Database_Core
        Database_Alpha
        Database_NumTracks
        Database_TracksIDX
    End Enum

    Public Enum PhatNoiseFileMode
        FileMode_Album
        FileMode_Artist
        FileMode_Genre
    End Enum

#Region "Properties"
    ''' <summary>
    ''' Setter appends a missing trailing backslash, so "C:\Data" and "C:\Data\" both store
    ''' "C:\Data\".
    ''' </summary>
    Public Property DatabasePath() As String
        Get
            Return m_Directory
        End Get
        Set(ByVal Value As String)
            m_Directory = Value
            If m_Directory.EndsWith("\") = False Then
                m_Directory = m_Directory + "\"
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Every input is stored in fields before WriteTrackIndexes runs, because the private writers
    ''' read paths, playlists, controls and speech settings only from fields. Playlists must not be
    ''' Nothing: its Count is read in WriteTrackIndexes before that method's Try, so a missing
    ''' collection throws instead of returning False. Returns False when any step inside that Try
    ''' fails, and files written up to that point stay on disk.
    ''' </summary>
    Public Function BuildDMSDatabases(ByVal DMSPath As String, ByVal ProfilePath As String, ByVal Playlists As Collection, ByVal ApplicationPath As String, ByRef OverAllProgressLabel As Label, ByRef OverAllProgressBar As ProgressBar, ByRef CurrentProgressLabel As Label, ByRef CurrentProgressBar As ProgressBar, ByRef TinyProgress As ProgressBar, ByVal TTSVoice As String, ByVal TTSRate As Integer, ByVal TTSFormat As Integer) As Boolean
        m_OverAllProgressBar = OverAllProgressBar
        m_OverAllProgressLabel = OverAllProgressLabel
        m_CurrentProgressBar = CurrentProgressBar
        m_CurrentProgressLabel = CurrentProgressLabel
        m_TinyProgressBar = TinyProgress

        m_TTSVoice = TTSVoice
        m_TTSRate = TTSRate
        m_TTSFormat = TTSFormat

        m_OverAllProgressBar.Maximum = 1
        m_OverAllProgressBar.Value = 0

        m_CurrentProgressBar.Maximum = 1
        m_CurrentProgressBar.Value = 0

        m_TinyProgressBar.Maximum = 1
        m_TinyProgressBar.Value = 0

        m_ProfilePath = ProfilePath
        ' Both folders need a trailing backslash because every writer builds paths by plain
        ' concatenation; "C:\Profile" & "Albums\" would otherwise give "C:\ProfileAlbums\".
        If m_ProfilePath.EndsWith("\") = False Then
            m_ProfilePath = m_ProfilePath & "\"
        End If

        ' Fresh groupings on every build, so groups and positions from an earlier run don't carry
        ' into the new files.
        m_Artists = New Artists
        m_Genres = New Genres
        m_Albums = New Albums
        If DMSPath.EndsWith("\") = False Then
            DMSPath = DMSPath & "\"
        End If
        m_DMSPath = DMSPath

        m_ApplicationPath = ApplicationPath

        m_Playlists = Playlists

        If WriteTrackIndexes(DMSPath) = False Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Writes tracks.idx in the device folder: a 4-byte track count followed by one 4-byte offset
    ''' into tracks.db per track, ordered by unique ID, so the entry for ID n sits at byte 4 +
    ''' 4*(n-1). Any exception from here down, including those rethrown by WriteTracksDB and
    ''' WriteTracksDat, is caught at the end and becomes False.
    ''' </summary>
    Private Function WriteTrackIndexes(ByVal DMSPath As String) As Boolean
        m_OverAllProgressBar.Maximum = 8
        m_OverAllProgressBar.Value = 0

        m_OverAllProgressLabel.Text = "Preparing DMS data, and writing data files..."
        m_OverAllProgressLabel.Refresh()

        ' One step per playlist in the counting loop below, plus one spare.
        m_CurrentProgressBar.Maximum = m_Playlists.Count + 1
        m_CurrentProgressBar.Value = 0
        m_CurrentProgressLabel.Text = "Preparing DMS track positions..."
        m_CurrentProgressLabel.Refresh()

        Try
            'Write the Track index file in the root
            Dim fsTracksFile As New FileStream(DMSPath & "tracks.idx", FileMode.Create)
            Dim bwTracksFile As New BinaryWriter(fsTracksFile)

            Dim TrackCount As Integer = 0
            ' ReadTracks must run for every playlist before WriteTracksDB, which walks the same
            ' Tracks lists to assign IDs; the sum taken here is the number of offsets that follow
            ' the count.
            For Each Playlist As Album In m_Playlists
                Playlist.ReadTracks("", False)
                TrackCount = TrackCount + Playlist.Tracks.Count
                m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
            Next
            bwTracksFile.Write(GetBytes(TrackCount))

            Dim TrackID As Integer
            Dim TrackIDBytes() As Byte
            ' Offsets come back at index UniqueID-1; three tracks with records of 40, 55 and 38
            ' bytes give 0, 40, 95.
            Dim Indices() As Integer = WriteTracksDB(DMSPath)
            For Each TrackID In Indices
                TrackIDBytes = BitConverter.GetBytes(TrackID)
                bwTracksFile.Write(TrackIDBytes)
            Next
            Try
                bwTracksFile.Close()
                fsTracksFile.Close()
            Catch ex As Exception
                Throw
            End Try

            ' Runs only after tracks.idx is closed and WriteTracksDB has finished, because it
            ' needs the unique IDs and the three groupings filled there.
            WriteTracksDat(DMSPath, TrackCount)

            Return True
        Catch
            Return False
        End Try
    End Function
#Region "Index File Generation"


    ''' <summary>
    ''' Writes tracks.dat with one 32-byte record per track, in the same playlist-then-track order
    ''' used to assign unique IDs, so the record for ID n starts at byte 32*(n-1). Each record holds
    ''' four pairs of 4-byte integers: playlist number and position, then group number and position
    ''' in the genre, artist and album groupings.
    ''' </summary>
    Private Sub WriteTracksDat(ByVal DMSPath As String, ByVal TotalTrackCount As Integer)
        Dim fsTracksDat As FileStream = Nothing
        Dim bwTracksDat As BinaryWriter
        Dim I As Integer

        m_OverAllProgressLabel.Text = "Finalising DMS databases..."
        m_OverAllProgressLabel.Refresh()

        ' This must equal the number of tracks iterated below. One increment past Maximum throws,
        ' and the build then fails without the announcements.
        m_CurrentProgressBar.Maximum = TotalTrackCount
        m_CurrentProgressBar.Value = 0
        m_CurrentProgressLabel.Text = "Writing DMS track positions..."
        m_CurrentProgressLabel.Refresh()

        Try


            fsTracksDat = New FileStream(DMSPath & "tracks.dat", FileMode.Create)
            bwTracksDat = New BinaryWriter(fsTracksDat)

            I = 0
            For Each Playlist As Album In m_Playlists
                I += 1
                For Each Track As Track In Playlist.Tracks
                    Dim DiscID As Integer = 0
                    Dim PlaylistPosition As Integer = 0

                    Dim DiscIDBytes As Byte() = GetBytes(I)
                    Dim PlaylistPosBytes As Byte() = GetBytes(Track.TrackPosition)
                    bwTracksDat.Write(DiscIDBytes)
                    bwTracksDat.Write(PlaylistPosBytes)

                    'Get the Genre
                    GetTrackInMode(Track.UniqueID, m_Genres, DiscID, PlaylistPosition)
                    ' A track not found in a grouping is written as -1, -1, because GetTrackInMode
                    ' sets both outputs to -1 before searching.
                    bwTracksDat.Write(GetBytes(DiscID))
                    bwTracksDat.Write(GetBytes(PlaylistPosition))

                    'Get the Artist
                    GetTrackInMode(Track.UniqueID, m_Artists, DiscID, PlaylistPosition)
                    bwTracksDat.Write(GetBytes(DiscID))
                    bwTracksDat.Write(GetBytes(PlaylistPosition))

                    'Get the Album
                    GetTrackInMode(Track.UniqueID, m_Albums, DiscID, PlaylistPosition)
                    bwTracksDat.Write(GetBytes(DiscID))
                    bwTracksDat.Write(GetBytes(PlaylistPosition))
                    m_CurrentProgressBar.Value += 1
                Next
            Next
            Try
                fsTracksDat.Close()
                bwTracksDat.Close()

            Catch ex As Exception
                Throw
            End Try
            ' Announcements start only after tracks.dat is closed; a failure here still reaches
            ' WriteTrackIndexes and makes the build return False.
            WriteAnnouncementFiles(BrowseType.BrowseMode_Albums, m_Albums)
            WriteAnnouncementFiles(BrowseType.BrowseMode_Artist, m_Artists)
            WriteAnnouncementFiles(BrowseType.BrowseMode_Genre, m_Genres)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Scans every group and every track until one has the same UniqueID, so it only matches if the
    ''' grouped copies carry the ID assigned before the Build*Data calls. DiscID is the group's
    ''' 1-based position in Values order, the same number WriteIDXFiles uses for n.idx;
    ''' PlaylistPosition is the track's position inside that group. Called three times per track,
    ''' its total work grows with the square of the track count.
    ''' </summary>
    Private Sub GetTrackInMode(ByVal TrackID As Integer, ByVal CollectionType As SortedList, ByRef DiscID As Integer, ByRef PlaylistPosition As Integer)
        Dim I As Integer = 0
        DiscID = -1
        PlaylistPosition = -1
        For Each Album As Album In CollectionType.Values()
            I += 1
            For Each Track As Track In Album.Tracks
                If Track.UniqueID = TrackID Then
                    DiscID = I
                    PlaylistPosition = Track.TrackPosition
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Assigns unique IDs from 1 across all playlists, fills the three groupings, and writes
    ''' tracks.db plus every index, count and letter file, then returns the record offsets. Old
    ''' num_tracks.db, alpha.db and .idx files are cleared first, because WriteIDXFiles appends to
    ''' every index file except the first of each kind.
    ''' </summary>
    Private Function WriteTracksDB(ByVal DMSPath As String) As Integer()
        Dim UniqueTrackID As Integer
        ' Starts with one element and ReDim Preserve grows it to the track count, so with no
        ' tracks the caller still gets a single zero.
        Dim Indices(0) As Integer
        Dim PlaylistNo As Integer = 0
        Dim fsTracksDB As FileStream = Nothing
        Dim bwTracksDB As BinaryWriter
        m_OverAllProgressBar.Value = m_OverAllProgressBar.Value + 1
        m_CurrentProgressBar.Maximum = 5
        m_CurrentProgressBar.Value = 0

        m_CurrentProgressLabel.Text = "Clearing SSA/VIOT index files..."
        m_CurrentProgressLabel.Refresh()
        m_CurrentProgressLabel.Parent.Refresh()

        ' RootAlbums clears the profile folder itself; the other three clear its Albums, Artists
        ' and Genres subfolders.
        ClearIDXData(BrowseType.BrowseMode_RootAlbums)
        m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
        m_CurrentProgressLabel.Parent.Refresh()
        ClearIDXData(BrowseType.BrowseMode_Albums)
        m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
        m_CurrentProgressLabel.Parent.Refresh()
        ClearIDXData(BrowseType.BrowseMode_Artist)
        m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
        m_CurrentProgressLabel.Parent.Refresh()
        ClearIDXData(BrowseType.BrowseMode_Genre)
        m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
        m_CurrentProgressLabel.Parent.Refresh()

        Try
            m_OverAllProgressBar.Value = m_OverAllProgressBar.Value + 1

            m_CurrentProgressBar.Maximum = m_Playlists.Count + 1
            m_CurrentProgressBar.Value = 0

            m_CurrentProgressLabel.Text = "Writing playlist indexes && preparing SSA/VIOT files..."
            m_CurrentProgressLabel.Refresh()
            m_CurrentProgressLabel.Parent.Refresh()

            'Write the main database
            fsTracksDB = New FileStream(DMSPath & "tracks.db", FileMode.Create)

            bwTracksDB = New BinaryWriter(fsTracksDB)

            For Each Playlist As Album In m_Playlists
                PlaylistNo = PlaylistNo + 1

                m_TinyProgressBar.Maximum = Playlist.Tracks.Count + 1
                m_TinyProgressBar.Value = 0
                m_TinyProgressBar.Parent.Refresh()

                For Each Track As Track In Playlist.Tracks
                    ' IDs keep counting across playlists; with playlists of 3 and 2 tracks, the
                    ' second playlist's tracks get 4 and 5.
                    UniqueTrackID = UniqueTrackID + 1
                    Track.UniqueID = UniqueTrackID

                    'Generate Album/Genre/Artist/Number of Tracks etc.
                    BuildArtistData(Track)
                    ' UniqueID is already set when the three groupings take their copies. The
                    ' genre comes from the playlist, so all tracks of one playlist share a genre
                    ' group.
                    BuildGenreData(Track, Playlist.AlbumGenre)
                    BuildAlbumData(Track)

                    ' Length is read before this track's record is written, so it is the record's
                    ' first byte; CInt throws once tracks.db passes Integer.MaxValue bytes, which
                    ' fails the build.
                    ReDim Preserve Indices(UniqueTrackID - 1)
                    Indices(UniqueTrackID - 1) = CInt(fsTracksDB.Length)

                    Dim VioTrack As String = Track.TrackDMSLocation
                    ' Drops the first three characters, such as a drive prefix "E:\", and turns
                    ' backslashes into slashes. For example, "E:\Rock\a.mp3" becomes
                    ' "/dos/data/Rock/a.mp3". A location shorter than three characters throws here,
                    ' and the outer Catch closes tracks.db and fails the build.
                    VioTrack = "/dos/data/" & VioTrack.Substring(3).Replace("\", "/")

                    ' Fields are UTF-8 text separated by tabs and ended by CRLF: device path,
                    ' title, artist, playlist name, genre, unique ID, relative location, position,
                    ' art location. A tab inside any value would shift every later field.
                    bwTracksDB.Write(GetBytes(VioTrack & vbTab))
                    bwTracksDB.Write(GetBytes(Track.TrackTitle & vbTab))
                    bwTracksDB.Write(GetBytes(Track.TrackArtist & vbTab))
                    bwTracksDB.Write(GetBytes(Playlist.Name & vbTab))
                    bwTracksDB.Write(GetBytes(Playlist.AlbumGenre & vbTab))
                    bwTracksDB.Write(GetBytes(UniqueTrackID & vbTab))
                    bwTracksDB.Write(GetBytes(Track.RelativeLocation & vbTab))
                    bwTracksDB.Write(GetBytes(Track.TrackPosition & vbTab))
                    bwTracksDB.Write(GetBytes(Playlist.ArtLocation & Microsoft.VisualBasic.vbCrLf))

                    m_TinyProgressBar.Value = m_TinyProgressBar.Value + 1
                    m_TinyProgressBar.Parent.Refresh()
                Next
                ' Runs after the track loop, so the playlist's index file lists the IDs just
                ' assigned.
                WriteIDXFiles(BrowseType.BrowseMode_RootAlbums, Playlist, PlaylistNo)
                m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
                m_CurrentProgressBar.Parent.Refresh()
            Next
            m_TinyProgressBar.Maximum = 1
            m_TinyProgressBar.Value = 0
            Try
                bwTracksDB.Close()
                fsTracksDB.Close()

            Catch ex As Exception
                Throw
            End Try

            m_CurrentProgressLabel.Text = "Writing Playlist SSA files ..."
            m_CurrentProgressLabel.Refresh()
            ' For playlists the count file has no leading count, only one track count per
            ' playlist.
            WriteNumTracks(BrowseType.BrowseMode_RootAlbums, m_Playlists)


            m_OverAllProgressBar.Value = m_OverAllProgressBar.Value + 1

            m_CurrentProgressBar.Maximum = m_Albums.Count + 1
            m_CurrentProgressBar.Value = 0

            m_CurrentProgressLabel.Text = "Writing Album indexes ..."
            m_CurrentProgressLabel.Refresh()
            m_CurrentProgressLabel.Parent.Refresh()
            PlaylistNo = 0
            ' Numbering follows Values order, which GetTrackInMode and WriteAlphaDB also use, so
            ' album n here is album n in tracks.dat; alpha.db stores the zero-based index n-1.
            For Each Playlist As Album In m_Albums.Values
                PlaylistNo = PlaylistNo + 1
                WriteIDXFiles(BrowseType.BrowseMode_Albums, Playlist, PlaylistNo)
                m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
                m_CurrentProgressBar.Parent.Refresh()
            Next

            WriteNumTracks(BrowseType.BrowseMode_Albums, m_Albums)
            WriteAlphaDB(BrowseType.BrowseMode_Albums, m_Albums)

            m_OverAllProgressBar.Value = m_OverAllProgressBar.Value + 1
            m_CurrentProgressBar.Maximum = m_Artists.Count + 1
            m_CurrentProgressBar.Value = 0

            m_CurrentProgressLabel.Text = "Writing Artist indexes ..."
            m_CurrentProgressLabel.Refresh()
            m_CurrentProgressLabel.Parent.Refresh()

            PlaylistNo = 0
            For Each Playlist As Album In m_Artists.Values
                PlaylistNo = PlaylistNo + 1
                WriteIDXFiles(BrowseType.BrowseMode_Artist, Playlist, PlaylistNo)
                m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
                m_CurrentProgressBar.Parent.Refresh()
            Next
            WriteNumTracks(BrowseType.BrowseMode_Artist, m_Artists)
            WriteAlphaDB(BrowseType.BrowseMode_Artist, m_Artists)

            m_OverAllProgressBar.Value = m_OverAllProgressBar.Value + 1
            m_CurrentProgressBar.Maximum = m_Genres.Count + 1
            m_CurrentProgressBar.Value = 0

            m_CurrentProgressLabel.Text = "Writing Genre indexes ..."
            m_CurrentProgressLabel.Refresh()
            m_CurrentProgressLabel.Parent.Refresh()

            PlaylistNo = 0
            For Each Playlist As Album In m_Genres.Values
                PlaylistNo = PlaylistNo + 1
                WriteIDXFiles(BrowseType.BrowseMode_Genre, Playlist, PlaylistNo)
                m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
                m_CurrentProgressBar.Parent.Refresh()
            Next
            WriteNumTracks(BrowseType.BrowseMode_Genre, m_Genres)
            WriteAlphaDB(BrowseType.BrowseMode_Genre, m_Genres)

        Catch
            ' Closes tracks.db before rethrowing so WriteTrackIndexes can return False without
            ' leaving the file open; index files already written stay on disk.
            If fsTracksDB IsNot Nothing Then
                fsTracksDB.Close()
                fsTracksDB = Nothing
            End If
            Throw
        End Try
        Return Indices
    End Function

    ''' <summary>
    ''' Writes num_tracks.db into the folder for the browse type. For a grouping it writes the group
    ''' count, then each group's track count, all as 4-byte integers; genres with 4 and 7 tracks
    ''' give 2, 4, 7. The playlist version leaves out the leading count.
    ''' </summary>
    Private Sub WriteNumTracks(ByVal BrowsingType As BrowseType, ByVal SourceAlbumCollection As Object)
        Dim PFolder As String = m_ProfilePath

        Dim NumTracksFile As String
        Dim FileStream As FileStream = Nothing
        Dim BinaryWriter As BinaryWriter
        Dim AlbumBytes(), TrackCountBytes() As Byte

        If BrowsingType = BrowseType.BrowseMode_Albums Then
            PFolder = PFolder & "Albums\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            PFolder = PFolder & "Artists\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            PFolder = PFolder & "Genres\"
        ElseIf BrowsingType = BrowseType.BrowseMode_RootAlbums Then

        End If

        EnsureFilePathExists(PFolder)

        NumTracksFile = "num_tracks.db"
        Try
            FileStream = New FileStream(PFolder & NumTracksFile, FileMode.Create)
            BinaryWriter = New BinaryWriter(FileStream)
            Dim PL As ICollection = Nothing
            ' The parameter is typed Object, so a grouping's Values is reached by late binding;
            ' the playlist Collection is enumerated directly.
            If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then
                PL = CType(SourceAlbumCollection.Values, ICollection)
            Else
                PL = CType(SourceAlbumCollection, ICollection)
            End If
            If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then
                AlbumBytes = GetBytes(PL.Count)
                BinaryWriter.Write(AlbumBytes)
            End If
            For Each Album As Album In PL
                TrackCountBytes = GetBytes(Album.Tracks.Count)
                BinaryWriter.Write(TrackCountBytes)
            Next
            Try
                BinaryWriter.Close()
                FileStream.Close()

            Catch
                Throw
            End Try

        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes alpha.db: 26 four-byte entries for A to Z, each the zero-based index of the first
    ''' group whose trimmed, upper-cased name starts with that letter, or -1. For "ABBA", "Beck",
    ''' "Cher" the entries are 0, 1, 2, then -1 for D to Z. Each search resumes at the last index
    ''' found, which relies on groups being in name order.
    ''' </summary>
    Private Sub WriteAlphaDB(ByVal BrowsingType As BrowseType, ByVal SourceAlbumCollection As Object)
        Dim PFolder As String = m_ProfilePath

        Dim AlphaFile As String
        Dim FileStream As FileStream = Nothing
        Dim BinaryWriter As BinaryWriter
        Dim SL As SortedList = Nothing
        Dim Col As Collection
        Dim Max As Integer
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            PFolder = PFolder & "Albums\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            PFolder = PFolder & "Artists\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            PFolder = PFolder & "Genres\"
        ElseIf BrowsingType = BrowseType.BrowseMode_RootAlbums Then

        End If

        EnsureFilePathExists(PFolder)
        Dim AlphabetBytes() As Byte
        AlphaFile = "alpha.db"
        Try
            FileStream = New FileStream(PFolder & AlphaFile, FileMode.Create)
            BinaryWriter = New BinaryWriter(FileStream)
            SL = Nothing
            Col = Nothing
            Max = 0

            If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then
                SL = CType(SourceAlbumCollection, SortedList)
                Max = SourceAlbumCollection.count - 1
            Else
                Col = CType(SourceAlbumCollection, Collection)
                Max = SourceAlbumCollection.count
            End If

            Dim LastPos As Integer = 0
            ' 65 to 90 are the character codes of A to Z.
            For I As Integer = 65 To 90
                Dim Found As Boolean = False
                If BrowsingType = BrowseType.BrowseMode_RootAlbums Then
                    LastPos = 0
                End If
                For X As Integer = LastPos To Max
                    Dim P As Album = Nothing
                    If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then
                        P = CType(SL.GetByIndex(X), Album)
                    Else
                        P = CType(Col.Item(X), Album)
                    End If
                    If Not P Is Nothing Then
                        If P.Name.ToUpper.Trim.StartsWith(Chr(I)) Then
                            AlphabetBytes = GetBytes(X)
                            BinaryWriter.Write(AlphabetBytes)
                            Found = True
                            If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then
                                LastPos = X
                            End If
                            Exit For
                        End If
                    End If
                Next
                ' A letter with no group still gets an entry, so the file is always 104 bytes.
                If Found = False Then
                    AlphabetBytes = GetBytes(-1)
                    BinaryWriter.Write(AlphabetBytes)
                End If
            Next
            Try
                BinaryWriter.Close()
                FileStream.Close()

            Catch
                Throw
            End Try

        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' UTF-8 with no length prefix or terminator; callers append the tab or CRLF separators
    ''' themselves.
    ''' </summary>
    Private Function GetBytes(ByVal SourceText As String) As Byte()
        Dim Bytes() As Byte = Nothing
        Bytes = Encoding.UTF8.GetBytes(SourceText)

        If Not BitConverter.IsLittleEndian Then
            Array.Reverse(Bytes)
        End If
        Return Bytes
    End Function

    ''' <summary>
    ''' Four bytes, least significant first: 5 becomes 05 00 00 00.
    ''' </summary>
    Private Function GetBytes(ByVal SourceInteger As Integer) As Byte()
        Dim Bytes() As Byte = Nothing
        Bytes = BitConverter.GetBytes(SourceInteger)
        If Not BitConverter.IsLittleEndian Then
            Array.Reverse(Bytes)
        End If
        Return Bytes
    End Function

    ''' <summary>
    ''' Files a copy of the track under its album name, creating the group the first time the name
    ''' is seen. Positions run 1, 2, 3 in the order tracks are met across playlists, so tracks
    ''' sharing an album name from different playlists end up in one group.
    ''' </summary>
    Private Sub BuildAlbumData(ByVal TrackItem As Track)
        Dim PL As Album = Nothing
        If m_Albums.Contains(TrackItem.TrackAlbumName) = False Then
            PL = New Album(m_ApplicationPath)
            PL.Name = TrackItem.TrackAlbumName
            m_Albums.Add(TrackItem.TrackAlbumName, PL)
        Else
            PL = CType(m_Albums.Item(TrackItem.TrackAlbumName), Album)
        End If

        Dim TK As Track = TrackItem.Clone(PL.AlbumKey)
        TK.TrackPosition = PL.Tracks.Count + 1
        PL.Tracks.Add(TK)
    End Sub
#End Region

    ''' <summary>
    ''' Writes the unique IDs of one playlist's or group's tracks, 4 bytes each, to its own index
    ''' file: Pn-1.idx in the profile folder for playlist n, or n.idx in the Albums, Artists or
    ''' Genres subfolder for group n.
    ''' </summary>
    Private Sub WriteIDXFiles(ByVal BrowsingType As BrowseType, ByVal PlayList As Album, ByVal PlaylistCount As Integer)
        Dim PFolder As String = m_ProfilePath
        Dim IDXFile As String
        Dim FileStream As FileStream = Nothing
        Dim BinaryWriter As BinaryWriter
        Dim UniqueIDBytes() As Byte
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            PFolder = PFolder & "Albums\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            PFolder = PFolder & "Artists\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            PFolder = PFolder & "Genres\"
        ElseIf BrowsingType = BrowseType.BrowseMode_RootAlbums Then
            PlaylistCount = PlaylistCount - 1
        End If
        EnsureFilePathExists(PFolder)
        ' The third playlist gives P2.idx; the third genre gives 3.idx in Genres.
        IDXFile = IIf(BrowsingType = BrowseType.BrowseMode_RootAlbums, "P", "") & PlaylistCount.ToString & ".idx"
        Try
            ' And binds tighter than Or, so this reads (root and 0) or (group and 1). Only the
            ' first file of each kind is created fresh; the rest open in Append mode, which
            ' creates a missing file but would extend a leftover one, hence ClearIDXData first.
            If (BrowsingType = BrowseType.BrowseMode_RootAlbums) And (PlaylistCount = 0) Or (BrowsingType <> BrowseType.BrowseMode_RootAlbums) And (PlaylistCount = 1) Then
                FileStream = New FileStream(PFolder & IDXFile, FileMode.Create)
            Else
                FileStream = New FileStream(PFolder & IDXFile, FileMode.Append)
            End If

            BinaryWriter = New BinaryWriter(FileStream)
            For Each Track As Track In PlayList.Tracks
                UniqueIDBytes = GetBytes(Track.UniqueID)
                BinaryWriter.Write(UniqueIDBytes)
            Next
            Try
                BinaryWriter.Close()
                FileStream.Close()

            Catch
                Throw
            End Try

        Catch
            ' The stream is closed before rethrowing so the file isn't left open.
            If Not FileStream Is Nothing Then
                FileStream.Close()
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deletes num_tracks.db, alpha.db and every .idx file in the folder for the browse type.
    ''' File.Delete doesn't throw for a missing file; other failures are swallowed, per file for
    ''' index files and for the whole step otherwise, so the build goes on even when a file can't be
    ''' removed.
    ''' </summary>
    Private Sub ClearIDXData(ByVal BrowsingType As BrowseType)
        Dim PFolder As String = m_ProfilePath
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            PFolder = PFolder & "Albums\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            PFolder = PFolder & "Artists\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            PFolder = PFolder & "Genres\"
        ElseIf BrowsingType = BrowseType.BrowseMode_RootAlbums Then

        End If
        EnsureFilePathExists(PFolder)
        Try
            System.IO.File.Delete(PFolder & "num_tracks.db")
            System.IO.File.Delete(PFolder & "alpha.db")
            For Each IDXFile As String In Directory.GetFiles(PFolder, "*.idx")
                Try
                    System.IO.File.Delete(IDXFile)

                Catch ex As Exception
                End Try
            Next
        Catch

        End Try


    End Sub

    ''' <summary>
    ''' Same grouping as BuildAlbumData, keyed by TrackArtist, with positions counted within each
    ''' artist.
    ''' </summary>
    Private Sub BuildArtistData(ByVal TrackItem As Track)
        Dim PL As Album = Nothing
        If m_Artists.Contains(TrackItem.TrackArtist) = False Then
            PL = New Album(m_ApplicationPath)
            PL.Name = TrackItem.TrackArtist
            m_Artists.Add(TrackItem.TrackArtist, PL)
        Else
            PL = CType(m_Artists.Item(TrackItem.TrackArtist), Album)
        End If

        Dim TK As Track = TrackItem.Clone(PL.AlbumKey)
        TK.TrackPosition = PL.Tracks.Count + 1
        PL.Tracks.Add(TK)
    End Sub

    ''' <summary>
    ''' An empty genre is grouped as "Unclassified", and that name, not the album key, is passed to
    ''' Clone.
    ''' </summary>
    Private Sub BuildGenreData(ByVal TrackItem As Track, ByVal GenreName As String)
        Dim PL As Album = Nothing
        If GenreName = "" Then GenreName = "Unclassified"
        If m_Genres.Contains(GenreName) = False Then
            PL = New Album(m_ApplicationPath)
            PL.Name = GenreName
            m_Genres.Add(GenreName, PL)
        Else
            PL = CType(m_Genres.Item(GenreName), Album)
        End If

        Dim TK As Track = TrackItem.Clone(GenreName)
        TK.TrackPosition = PL.Tracks.Count + 1
        PL.Tracks.Add(TK)
    End Sub

#Region "Properties"
    Public Property DatabaseType() As PhatNoiseDatabaseType
        Get
            Return m_DatabaseType
        End Get
        Set(ByVal Value As PhatNoiseDatabaseType)
            m_DatabaseType = Value
        End Set
    End Property

    Public Property DatabaseFileMode() As PhatNoiseFileMode
        Get
            Return m_FileMode
        End Get
        Set(ByVal Value As PhatNoiseFileMode)
            m_FileMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Records each group name, after the phonetic dictionary rewrites it, as TTS\name.wav under
    ''' the device folder. An existing file is kept, so a name shared by an album, an artist and a
    ''' genre, or left from an earlier build, is generated once and reused.
    ''' </summary>
    Private Sub WriteAnnouncementFiles(ByVal BrowsingType As BrowseType, ByVal SourceCollection As SortedList)
        EnsureFilePathExists(m_DMSPath & "TTS\")
        m_CurrentProgressBar.Maximum = SourceCollection.Count + 1
        m_CurrentProgressBar.Value = 0
        m_CurrentProgressLabel.Text = "Generating SSA/VIOT announcements for: "
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            m_CurrentProgressLabel.Text = m_CurrentProgressLabel.Text & " Albums"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            m_CurrentProgressLabel.Text = m_CurrentProgressLabel.Text & " Artist"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            m_CurrentProgressLabel.Text = m_CurrentProgressLabel.Text & " Genre"
        End If
        m_CurrentProgressLabel.Refresh()
        m_CurrentProgressLabel.Parent.Refresh()

        For Each Album As Album In SourceCollection.Values
            Dim Name As String = Album.Name

            ' Forbidden characters are removed, so "AC/DC" gives "ACDC.wav", and names that differ
            ' only in those characters share a file.
            Dim TTSFilePath As String = m_DMSPath & "TTS\" & ReplaceInvalidFileNameCharacters(Album.Name) & ".wav"
            If System.IO.File.Exists(TTSFilePath) = False Then
                Dim Phonetics As New PhoneticDictionary
                Dim PhoneticText As String = Phonetics.GetPhonetics(Name)

                Dim TTS As New TTS

                TTS.GenerateSpeech(m_TTSVoice, PhoneticText, m_TTSRate, TTSFilePath, m_TTSFormat)

                m_CurrentProgressBar.Value = m_CurrentProgressBar.Value + 1
                m_CurrentProgressLabel.Refresh()
                m_CurrentProgressLabel.Parent.Refresh()
            End If
        Next

    End Sub
    ''' <summary>
    ''' RootAlbums stands for the caller's playlists, kept in the profile folder itself with
    ''' P-prefixed index names; the other values map to the Albums, Artists and Genres subfolders.
    ''' </summary>
    Private Enum BrowseType
        BrowseMode_RootAlbums
        BrowseMode_Albums
        BrowseMode_Artist
        BrowseMode_Genre
    End Enum

    ''' <summary>
    ''' Removes, rather than replaces, the nine characters Windows forbids in file names; an
    ''' all-forbidden name gives an empty result and so the file ".wav".
    ''' </summary>
    Private Function ReplaceInvalidFileNameCharacters(ByVal SourceName As String) As String
        Dim Name As String = ""
        Name = SourceName.Replace("\", "")
        Name = Name.Replace("/", "")
        Name = Name.Replace(":", "")
        Name = Name.Replace("*", "")
        Name = Name.Replace("?", "")
        Name = Name.Replace("""", "")
        Name = Name.Replace("<", "")
        Name = Name.Replace(">", "")
        Name = Name.Replace("|", "")

        Return Name
    End Function

#End Region

End Class
