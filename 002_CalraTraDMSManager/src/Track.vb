Imports Un4seen.Bass
Imports Un4seen.Bass.AddOn.Tags

''' <summary>
''' Holds one track's file location, tag details and album key; the track is stored under the key
''' AlbumKey\FileName.
''' </summary>
Public Class Track
    Private m_TrackTitle As String = ""
    Private m_TrackArtist As String = ""
    Private m_TrackLocation As String = ""
    Private m_TrackGenre As String = ""
    Private m_Tags As TAG_INFO
    Private m_TrackFilename As String = ""
    Private m_Modified As Boolean = False
    Private m_FileExists As Boolean
    Private m_TitlePhonetic As String = ""
    ''' <summary>
    ''' Stored as a string but exposed as an Integer, so the default converts and reads back as -1.
    ''' </summary>
    Private m_TrackPosition As String = -1
    Private m_BassStartupPath As String = ""
    Private m_IsSelected As Boolean = False
    Private m_AlbumKey As String = ""
    Private m_IsDataTrack As Boolean = False
    Private m_UniqueTrackID As Integer = -1
    Private m_OriginalLocation As String = ""
    Private m_TrackAlbum As String = ""

#Region " Overloaded New "
    ''' <summary>
    ''' Every instance registers with BASS.NET and loads plugins from BassStartupPath, clones
    ''' included, so each new Track repeats that work.
    ''' </summary>
    Public Sub New(ByVal BassStartupPath As String, ByVal AlbumKey As String)
        ' ######################################################################################
        ' PURPOSE : Create an instance of a track
        ' PARAMS  : BassStartupPath = runtime location for bass.net dlls and tag offsets
        '         : AlbumKey = the current album key for the track
        ' ######################################################################################
        MyBase.New()
        Me.m_AlbumKey = AlbumKey
        Me.m_BassStartupPath = BassStartupPath
        ' Register with BASSNET
        BassNet.Registration("registration@mail.example", "BASSNET_REGISTRATION_KEY")
        ' Load all plugins from the startup path
        Bass.BASS_PluginLoadDirectory(BassStartupPath)
    End Sub
#End Region

#Region "Track Display Title"
    Public Property TrackTitle() As String
        ' ######################################################################################
        ' PURPOSE : Read / write the track name/title
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_TrackTitle
        End Get
        Set(ByVal Value As String)
            Me.m_TrackTitle = Value
        End Set
    End Property
#End Region

#Region "Track Display Artist"
    Public Property TrackArtist() As String
        ' ######################################################################################
        ' PURPOSE : Read / write the track artist
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_TrackArtist
        End Get
        Set(ByVal Value As String)
            Me.m_TrackArtist = Value
        End Set
    End Property
#End Region

#Region "Track Location"
    Public Property TrackDMSLocation() As String
        ' ######################################################################################
        ' PURPOSE : Read / write the track location (as long as its not the defined audio or data folder)
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_TrackLocation
        End Get
        Set(ByVal Value As String)
            Dim NewFileInfo As IO.FileInfo

            ' Store the original location of the track, so any copy operations have an
            ' original location to copy from.
            If m_TrackLocation > "" Then
                ' Only the location before the latest change is kept: set A, then B, then C, and
                ' the original location is B, not A.
                Me.m_OriginalLocation = m_TrackLocation
            End If

            ' Set the current location for track on PC
            Me.m_TrackLocation = Value

            ' The filename and existence flag change only when the new path exists; a missing path
            ' leaves both at their previous values.
            If IO.File.Exists(Me.m_TrackLocation) Then
                ' Extract the track filename and existence
                NewFileInfo = New IO.FileInfo(Me.m_TrackLocation)
                Me.m_FileExists = True
                Me.m_TrackFilename = NewFileInfo.Name
            End If
        End Set
    End Property
#End Region

#Region "Relative Location"
    Public ReadOnly Property RelativeLocation() As String
        ' ######################################################################################
        ' PURPOSE : Retrieve the file location from the PC (original location)
        '         : not the reassigned DMS speciifc locations...
        ' PARAMS  : none
        ' ######################################################################################
        Get
            ' Falls back to the current location when the location has been set only once.
            If Me.m_OriginalLocation > "" Then
                Return Me.m_OriginalLocation
            Else
                Return Me.m_TrackLocation
            End If
        End Get
    End Property
#End Region

#Region "Track Meta Tags Info"
    Public Property TagInfo() As TAG_INFO
        ' ######################################################################################
        ' PURPOSE : Read / write the track ID3 meta data info
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_Tags
        End Get
        Set(ByVal Value As TAG_INFO)
            Me.m_Tags = Value
        End Set
    End Property
#End Region

#Region " Filename "
    Public Property FileName() As String
        ' ######################################################################################
        ' PURPOSE : return just the filename for the track, or sets the filename for the track
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_TrackFilename
        End Get
        Set(ByVal Value As String)
            Me.m_TrackFilename = Value
            ' A bare filename is checked against the process's current directory, not the track's
            ' folder.
            Me.m_FileExists = IO.File.Exists(Me.m_TrackFilename)
        End Set
    End Property
#End Region

#Region " Modified "
    Public Property Modified() As Boolean
        ' ######################################################################################
        ' PURPOSE : return or set the modified status for the track
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_Modified
        End Get
        Set(ByVal Value As Boolean)
            Me.m_Modified = Value
        End Set
    End Property
#End Region

#Region " Exists "
    Public ReadOnly Property Exists() As Boolean
        ' ######################################################################################
        ' PURPOSE : return whether the track file exists (True when no location is set)
        ' PARAMS  : none
        ' ######################################################################################
        Get
            ' An empty location counts as existing; otherwise the disk is checked on every call
            ' rather than using the stored flag.
            If Me.m_TrackLocation > "" Then
                Return IO.File.Exists(Me.m_TrackLocation)
            Else
                Return True
            End If
        End Get
    End Property
#End Region

#Region "Track Phonetic Title"
    Public Property Phonetic() As String
        ' ######################################################################################
        ' PURPOSE : Read / write the track phonetic title
        ' PARAMS  : none
        ' ######################################################################################
        Get
            ' Falls back to the title when no phonetic title has been set.
            If Me.m_TitlePhonetic > "" Then
                Return Me.m_TitlePhonetic
            Else
                Return Me.m_TrackTitle
            End If
        End Get
        Set(ByVal Value As String)
            Me.m_TitlePhonetic = Value
        End Set
    End Property
#End Region

#Region " Track Position "
    Public Property TrackPosition() As Integer
        ' ######################################################################################
        ' PURPOSE : return or set the track playlist position for the track
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_TrackPosition
        End Get
        Set(ByVal Value As Integer)
            Me.m_TrackPosition = Value
        End Set
    End Property
#End Region

#Region " Track Selected "
    Public Property IsSelected() As Boolean
        ' ######################################################################################
        ' PURPOSE : return or set the track selected state
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_IsSelected
        End Get
        Set(ByVal Value As Boolean)
            Me.m_IsSelected = Value
        End Set
    End Property
#End Region

#Region " Clone Track "
    Public Function Clone() As Track
        ' ######################################################################################
        ' PURPOSE : create a clone of a track with the same values
        ' PARAMS  : none
        ' ######################################################################################
        Dim NewTrack As Track

        ' The new track starts with an empty location, so the source's original location is
        ' copied below and the clone's RelativeLocation is the source's.
        NewTrack = New Track(Me.m_BassStartupPath, Me.m_AlbumKey)

        With NewTrack
            ' Only an album name that was read or set is copied, so a clone without one falls back
            ' to its own album key.
            .TrackAlbumName = Me.m_TrackAlbum
            .FileName = Me.FileName
            .TagInfo = Me.TagInfo
            .Modified = Me.Modified()
            .TrackArtist = Me.TrackArtist()
            ' Runs after FileName, so when the file exists its name taken from the path overwrites
            ' the filename copied above.
            .TrackDMSLocation = Me.TrackDMSLocation()
            .m_OriginalLocation = Me.m_OriginalLocation
            .TrackTitle = Me.TrackTitle
            ' Copies the title when no phonetic title is set, so the clone holds it as its own
            ' phonetic value.
            .Phonetic = Me.Phonetic
            ' The selected and data-track flags are not copied and keep their defaults.
            .TrackPosition = Me.TrackPosition
            .UniqueID = Me.UniqueID
        End With

        Return NewTrack

    End Function

    Public Function Clone(ByVal NewAlbumKey As String) As Track
        ' ######################################################################################
        ' PURPOSE : create a clone of a track with the same values
        ' PARAMS  : NewAlbumKey = album key for the cloned track
        ' ######################################################################################
        Dim NewTrack As Track = Me.Clone

        ' Only the key changes, so a track keyed "Rock" with no album name, cloned with "Jazz",
        ' reports "Jazz" as its album name.
        NewTrack.m_AlbumKey = NewAlbumKey

        Return NewTrack

    End Function
#End Region

#Region "Read Tags "
    Public Sub ReadTags(ByVal MarkAsUpdated As Boolean)
        ' ######################################################################################
        ' PURPOSE : read the tags from the track
        '         : ** Modified to true if mark as updated is set to True **
        ' PARAMS  : MarkAsUpdated - mark as updated
        ' ######################################################################################
        ' Return the default meta tag information from the track
        Me.m_Tags = New TAG_INFO

        ' When no tags can be read this returns Nothing, which replaces the empty TAG_INFO; title,
        ' artist, album and Modified then keep their old values.
        Me.m_Tags = BassTags.BASS_TAG_GetFromFile(Me.m_TrackLocation)

        If Not Me.m_Tags Is Nothing Then
            ' Read the tag values
            Me.m_Modified = MarkAsUpdated
            Me.m_TrackArtist = Me.m_Tags.artist
            Me.m_TrackTitle = Me.m_Tags.title
            Me.m_TrackAlbum = Me.m_Tags.album
        End If
    End Sub
#End Region

#Region " Write Tags "
    Public Sub WriteTags()
        ' Writes the three values ReadTags reads back into the track's file
        Using TagFile As TagLib.File = TagLib.File.Create(Me.m_TrackLocation)
            TagFile.Tag.Title = Me.m_TrackTitle
            TagFile.Tag.Performers = New String() {Me.m_TrackArtist}
            TagFile.Tag.Album = Me.m_TrackAlbum
            TagFile.Save()
        End Using
    End Sub
#End Region

#Region "Track Key "
    Public ReadOnly Property TrackKey() As String
        Get
            ' Example: album key "Album1" with filename "song.mp3" gives "Album1\song.mp3"; an
            ' empty filename gives "Album1\".
            Return Me.m_AlbumKey & "\" & Me.m_TrackFilename
        End Get
    End Property
    Public Function ModifyKey(ByVal AlbumKey As String) As String
        ' ######################################################################################
        ' PURPOSE : function that automatically updates the key based on the current filename,
        '           but returns a track key to be used as the store of the track
        ' PARAMS  : new album key for the track
        ' RETURNS : New Key for the track
        ' ######################################################################################
        Dim ErrMsg As String = ""

        ' Both values are required; on failure the album key is left unchanged and both messages
        ' are joined on separate lines.
        If Me.m_TrackTitle <> "" And AlbumKey <> "" Then
            ' The track title is mandatory, the album does not need to have a name
            Me.m_AlbumKey = AlbumKey
            Return Me.TrackKey
        Else
            ' If the album key or the track title is missing, raise an exception
            ErrMsg = ""
            If Me.m_TrackTitle = "" Then ErrMsg = "The track title is missing."
            If AlbumKey = "" Then ErrMsg &= IIf(ErrMsg > "", vbCrLf, "") & "Blank album keys are not allowed."
            Throw New Exception(ErrMsg)
        End If
    End Function
#End Region

#Region " Track Is Data "
    Public Property TrackIsData() As Boolean
        ' ######################################################################################
        ' PURPOSE : return or set if the track is a data track or not
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_IsDataTrack
        End Get
        Set(ByVal Value As Boolean)
            Me.m_IsDataTrack = Value
        End Set
    End Property
#End Region

#Region " Unique ID "
    Public Property UniqueID() As Integer
        ' ######################################################################################
        ' PURPOSE : return or set the unique ID for the track
        ' PARAMS  : none
        ' ######################################################################################
        Get
            Return Me.m_UniqueTrackID
        End Get
        Set(ByVal Value As Integer)
            Me.m_UniqueTrackID = Value
        End Set
    End Property
#End Region

#Region " Album Name for Track "
    Public Property TrackAlbumName() As String
        ' ######################################################################################
        ' PURPOSE : return or set the album name for the track (the album key when not set)
        ' PARAMS  : none
        ' ######################################################################################
        Get
            ' Falls back to the album key when no album name has been read or set.
            If Me.m_TrackAlbum = "" Then
                Return Me.m_AlbumKey
            Else
                Return Me.m_TrackAlbum
            End If
        End Get
        Set(ByVal Value As String)
            Me.m_TrackAlbum = Value
        End Set
    End Property
#End Region

End Class
