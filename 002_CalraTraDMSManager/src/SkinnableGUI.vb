''' <summary>
''' Acts as an event hub for the sync process: each public Synch method only raises its matching
''' event, so the notifications reach whatever handlers the form has attached.
''' </summary>
Public Class SkinnableGUI
    Public Event SynchProgress_Initialised(ByVal SourceType As SynchType, ByVal Destination As SynchType, ByVal Playlists As Long)
    ''' <summary>
    ''' Raises changes to the progress
    ''' </summary>
    ''' <param name="PlaylistNumber">Number of current playlist</param>
    ''' <param name="TrackNumber">Current track number</param>
    ''' <param name="TotalTracks">Total no of tracks in playlist</param>
    ''' <param name="AlbumName">Name of current album</param>
    ''' <param name="TrackName">Current track name being moved</param>
    ''' <param name="CancelSynch">Set in external process if required to stop synch</param>
    Public Event SynchProgress_Changed(ByVal PlaylistNumber As Long, ByVal TrackNumber As Long, ByVal TotalTracks As Long, _
                                       ByVal AlbumName As String, ByVal TrackName As String, ByRef CancelSynch As Boolean)
    ''' <summary>
    ''' Error has occured during process
    ''' </summary>
    Public Event SynchProgress_ErrorOccured(ByVal PlaylistNumber As Long, ByVal TrackNumber As Long, ByVal Ex As Exception)
    ''' <summary>
    ''' Synch has completed
    ''' </summary>
    Public Event SynchProgress_Completed()
    ''' <summary>
    ''' Synch process has been cancelled
    ''' </summary>
    Public Event SynchProgress_Cancelled()
    Public Event SynchProgress_TrackProgressChanged(ByVal Sender As FileCopy)
    ''' <summary>
    ''' Request the full PC Playlist again
    ''' </summary>
    Public Event SynchRequest_SynchMediaPlaylist(ByRef MediaPlayList As Collection)

#Region " Basic Methods "
    ''' <summary>
    ''' Request the full PC Playlist again
    ''' </summary>
    Public Sub SynchRequestPlaylist(ByRef MediaPlaylist As Collection)
        ' MediaPlaylist is passed ByRef, so a handler that assigns a new collection replaces the
        ' one the caller holds.
        RaiseEvent SynchRequest_SynchMediaPlaylist(MediaPlaylist)
    End Sub

    Public Sub SynchProgressInitialised(ByVal SourceType As SynchType, ByVal Destination As SynchType, ByVal Playlists As Long)
        RaiseEvent SynchProgress_Initialised(SourceType, Destination, Playlists)
    End Sub

    Public Sub SynchProgressChanged(ByVal PlaylistNumber As Long, ByVal TrackNumber As Long, ByVal TotalTracks As Long, _
                                     ByVal AlbumName As String, ByVal TrackName As String, ByRef CancelSynch As Boolean)
        ' CancelSynch is passed ByRef, so a handler that sets it True changes the caller's
        ' variable; the caller has to check it after this call returns.
        RaiseEvent SynchProgress_Changed(PlaylistNumber, TrackNumber, TotalTracks, AlbumName, TrackName, CancelSynch)
    End Sub
    ''' <summary>
    ''' Error has occured during process
    ''' </summary>
    Public Sub SynchProgressErrorOccured(ByVal PlaylistNumber As Long, ByVal TrackNumber As Long, ByVal Ex As Exception)
        RaiseEvent SynchProgress_ErrorOccured(PlaylistNumber, TrackNumber, Ex)
    End Sub
    ''' <summary>
    ''' Synch has completed
    ''' </summary>
    Public Sub SynchProgressCompleted()
        RaiseEvent SynchProgress_Completed()
    End Sub
    ''' <summary>
    ''' Synch process has been cancelled
    ''' </summary>
    Public Sub SynchProgressCancelled()
        RaiseEvent SynchProgress_Cancelled()
    End Sub
    Public Sub SynchTrackProgressChanged(ByVal Sender As FileCopy)
        RaiseEvent SynchProgress_TrackProgressChanged(Sender)
    End Sub
#End Region

    ''' <summary>
    ''' Marks which side of the sync is the source and which the destination in
    ''' SynchProgress_Initialised.
    ''' </summary>
    Public Enum SynchType
        SynchType_DMS
        SynchType_PC
    End Enum

End Class
