Imports System.IO

''' <summary>
''' A named group of tracks: a playlist read from a folder, or an album, artist or genre that
''' DMSDatabase gathers from the playlists.
''' </summary>
Public Class Album
    Private m_ApplicationPath As String = ""
    Private m_AlbumLocation As String = ""
    Private m_Tracks As New TrackCollection

    Public Property Name() As String = ""
    Public Property AlbumGenre() As String = ""
    Public Property ArtLocation() As String = ""

    Public Sub New(ByVal ApplicationPath As String)
        m_ApplicationPath = ApplicationPath
    End Sub

    Public ReadOnly Property AlbumKey() As String
        Get
            Return Me.Name
        End Get
    End Property

    Public ReadOnly Property Tracks() As TrackCollection
        Get
            Return m_Tracks
        End Get
    End Property

    ''' <summary>
    ''' Fills Tracks from the files of AlbumLocation whose tags can be read, in name order; "" reads
    ''' the folder read last, and with no folder ever given the tracks stay as they are.
    ''' </summary>
    Public Sub ReadTracks(ByVal AlbumLocation As String, ByVal MarkAsUpdated As Boolean)
        If AlbumLocation > "" Then m_AlbumLocation = AlbumLocation
        If m_AlbumLocation = "" Then Exit Sub

        m_Tracks.Clear()
        Dim Files() As String = Directory.GetFiles(m_AlbumLocation)
        Array.Sort(Files)
        For Each TrackFile As String In Files
            Dim NewTrack As New Track(m_ApplicationPath, Me.AlbumKey)
            NewTrack.TrackDMSLocation = TrackFile
            NewTrack.ReadTags(MarkAsUpdated)
            ' ReadTags leaves TagInfo Nothing when the file's tags can't be read
            If NewTrack.TagInfo IsNot Nothing Then
                NewTrack.TrackPosition = m_Tracks.Count + 1
                m_Tracks.Add(NewTrack, NewTrack.TrackKey)
            End If
        Next
    End Sub
End Class
