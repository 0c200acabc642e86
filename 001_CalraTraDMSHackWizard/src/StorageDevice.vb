''' <summary>
''' A disk to be made a DMS, as the caller found it.
''' </summary>
Public Class StorageDevice
    ''' <summary>The disk's number, as diskpart's "select disk" takes it</summary>
    Public Property Index As Integer
    Public Property Model As String = ""
    ''' <summary>The disk's size in bytes</summary>
    Public Property Size As Long
    ''' <summary>The letter that the DMS volume gets</summary>
    Public Property DriveLetter As String = ""
End Class
