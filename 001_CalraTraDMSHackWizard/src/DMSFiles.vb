''' <summary>
''' The log and .sig files that the wizard keeps.
''' </summary>
Public Module DMSFiles
    ''' <summary>Appends TextToAppend and a line break to LogFile in LogDir; False when it can't.</summary>
    Public Function AppendToLog(ByVal LogDir As String, ByVal LogFile As String, ByVal TextToAppend As String) As Boolean
        Try
            IO.Directory.CreateDirectory(LogDir)
            IO.File.AppendAllText(IO.Path.Combine(LogDir, LogFile), TextToAppend & vbCrLf)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the MD5 digest of SourceFile (16 bytes) as DestinationSigFile, after copying an existing
    ''' DestinationSigFile into the folder BackupPath; False when the source is missing or a write fails.
    ''' </summary>
    Public Function GenerateSIGFile(ByVal SourceFile As String, ByVal DestinationSigFile As String, ByVal BackupPath As String) As Boolean
        Try
            Dim Digest() As Byte
            Using Source As IO.FileStream = IO.File.OpenRead(SourceFile), Hasher As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Digest = Hasher.ComputeHash(Source)
            End Using
            If IO.File.Exists(DestinationSigFile) Then
                IO.Directory.CreateDirectory(BackupPath)
                IO.File.Copy(DestinationSigFile, IO.Path.Combine(BackupPath, IO.Path.GetFileName(DestinationSigFile)), True)
            End If
            IO.File.WriteAllBytes(DestinationSigFile, Digest)
            Return True
        Catch
            Return False
        End Try
    End Function
End Module
