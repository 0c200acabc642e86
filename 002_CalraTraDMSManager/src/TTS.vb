Imports System.Speech.Synthesis
Imports System.Speech.AudioFormat

''' <summary>Speaks a text into a wave file.</summary>
Public Class TTS
    ''' <param name="Voice">Name of the voice; "" keeps the default voice</param>
    ''' <param name="Rate">Speaking rate, -10 to 10</param>
    ''' <param name="Format">Sample rate in Hz of the 16-bit mono wave file</param>
    Public Sub GenerateSpeech(ByVal Voice As String, ByVal Text As String, ByVal Rate As Integer, ByVal FilePath As String, ByVal Format As Integer)
        Using Synthesizer As New SpeechSynthesizer
            If Voice > "" Then Synthesizer.SelectVoice(Voice)
            Synthesizer.Rate = Rate
            Synthesizer.SetOutputToWaveFile(FilePath, New SpeechAudioFormatInfo(Format, AudioBitsPerSample.Sixteen, AudioChannel.Mono))
            Synthesizer.Speak(Text)
        End Using
    End Sub
End Class
