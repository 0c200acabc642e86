' Stand-in for BASS.NET (Un4seen.Bass and its Tags add-on), which is not served here.
' Registration and plug-in loading do nothing; the tags are read with TagLibSharp.
Namespace Global.Un4seen.Bass
    Public Class BassNet
        Public Shared Sub Registration(ByVal EMail As String, ByVal RegistrationKey As String)
        End Sub
    End Class

    Public Class Bass
        ''' <summary>There are no BASS plug-ins to load here, so nothing is loaded.</summary>
        Public Shared Function BASS_PluginLoadDirectory(ByVal PluginDirectory As String) As Object
            Return Nothing
        End Function
    End Class
End Namespace

Namespace Global.Un4seen.Bass.AddOn.Tags
    Public Class TAG_INFO
        Public title As String = ""
        Public artist As String = ""
        Public album As String = ""
    End Class

    Public Class BassTags
        ''' <summary>
        ''' Returns the file's title, artist and album ("" where absent), or Nothing when the file is
        ''' not audio or can't be read.
        ''' </summary>
        Public Shared Function BASS_TAG_GetFromFile(ByVal FileName As String) As TAG_INFO
            Try
                Using TagFile As TagLib.File = TagLib.File.Create(FileName)
                    If TagFile.Properties Is Nothing OrElse (TagFile.Properties.MediaTypes And TagLib.MediaTypes.Audio) = 0 Then
                        Return Nothing
                    End If
                    Dim Tags As New TAG_INFO
                    Tags.title = If(TagFile.Tag.Title, "")
                    Tags.artist = If(TagFile.Tag.FirstPerformer, "")
                    Tags.album = If(TagFile.Tag.Album, "")
                    Return Tags
                End Using
            Catch
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
