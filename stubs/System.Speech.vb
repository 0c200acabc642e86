' Stand-in for System.Speech (Windows only; Mono has none). Speak runs espeak-ng, then sox, which
' writes the wave file at the sample rate, bits and channels asked for.
Namespace Global.System.Speech.AudioFormat
    Public Enum AudioBitsPerSample
        Eight = 8
        Sixteen = 16
    End Enum

    Public Enum AudioChannel
        Mono = 1
        Stereo = 2
    End Enum

    Public Class SpeechAudioFormatInfo
        Friend SamplesPerSecond As Integer
        Friend BitsPerSample As AudioBitsPerSample
        Friend Channel As AudioChannel

        Public Sub New(ByVal SamplesPerSecond As Integer, ByVal BitsPerSample As AudioBitsPerSample, ByVal Channel As AudioChannel)
            Me.SamplesPerSecond = SamplesPerSecond
            Me.BitsPerSample = BitsPerSample
            Me.Channel = Channel
        End Sub
    End Class
End Namespace

Namespace Global.System.Speech.Synthesis
    Public Class SpeechSynthesizer
        Implements IDisposable

        Private m_Voice As String = ""
        Private m_WaveFile As String = ""
        Private m_Format As AudioFormat.SpeechAudioFormatInfo

        ''' <summary>-10 (slowest) to 10 (fastest); 0 speaks at espeak-ng's usual 175 words a minute.</summary>
        Public Property Rate As Integer

        Public Sub SelectVoice(ByVal Name As String)
            m_Voice = Name
        End Sub

        Public Sub SetOutputToWaveFile(ByVal Path As String, ByVal FormatInfo As AudioFormat.SpeechAudioFormatInfo)
            ' Windows paths are given: the folder separator of this machine stands in for "\".
            m_WaveFile = Path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            m_Format = FormatInfo
        End Sub

        Public Sub Speak(ByVal TextToSpeak As String)
            Dim SpokenFile As String = IO.Path.GetTempFileName()
            Try
                Dim WordsPerMinute As Integer = CInt(175 * Math.Pow(3, Rate / 10.0))
                Run("espeak-ng", If(m_Voice > "", "-v """ & m_Voice & """ ", "") & "-s " & WordsPerMinute & " -w """ & SpokenFile & """ """ & TextToSpeak.Replace("""", "") & """")
                Run("sox", "-t wav """ & SpokenFile & """ -r " & m_Format.SamplesPerSecond & " -b " & CInt(m_Format.BitsPerSample) & " -c " & CInt(m_Format.Channel) & " """ & m_WaveFile & """")
            Finally
                IO.File.Delete(SpokenFile)
            End Try
        End Sub

        Private Shared Sub Run(ByVal Program As String, ByVal Arguments As String)
            Dim Info As New Diagnostics.ProcessStartInfo(Program, Arguments)
            Info.UseShellExecute = False
            Info.RedirectStandardError = True
            Using Tool As Diagnostics.Process = Diagnostics.Process.Start(Info)
                Dim Errors As String = Tool.StandardError.ReadToEnd()
                Tool.WaitForExit()
                If Tool.ExitCode <> 0 Then Throw New InvalidOperationException(Program & " failed: " & Errors)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
