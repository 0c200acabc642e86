''' <summary>
''' A file copy whose progress SkinnableGUI hands on in SynchProgress_TrackProgressChanged.
''' </summary>
Public Class FileCopy
End Class
