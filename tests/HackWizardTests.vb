Public Class HackWizardTests
    Private Shared ReadOnly StandInsOnPath As String = AppDomain.CurrentDomain.BaseDirectory & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")

    ''' <summary>NewWizard on DriveLetter E, with the events it raised, repeats left out.</summary>
    Private Shared Function NewDMS(ByVal Folder As String, ByVal Size As Long, ByRef LBARequired As Boolean, ByVal Events As List(Of String)) As Boolean
        Dim Wizard As New HackWizard
        AddHandler Wizard.CreatingPartitions, Sub() Events.Add("CreatingPartitions")
        AddHandler Wizard.WaitingForProcess, Sub() If Events.Last() <> "WaitingForProcess" Then Events.Add("WaitingForProcess")
        AddHandler Wizard.WaitingForWMI, Sub() If Events.Last() <> "WaitingForWMI" Then Events.Add("WaitingForWMI")
        AddHandler Wizard.Formatting, Sub(Text As String) Events.Add("Formatting")
        Return Wizard.NewWizard("E", Nothing, Folder, New StorageDevice With {.Index = 1, .Model = "Disk", .Size = Size, .DriveLetter = "E"}, LBARequired)
    End Function

    <Fact>
    Public Sub NewWizardPartitionsAndFormatsTheDevice()
        Dim Folder As String = NewWorkFolder()
        Environment.SetEnvironmentVariable("PATH", StandInsOnPath)
        Dim LBARequired As Boolean = True
        Dim Events As New List(Of String)

        Assert.True(NewDMS(Folder, 137438953472, LBARequired, Events))
        Assert.Equal({"CreatingPartitions", "WaitingForProcess", "WaitingForWMI", "Formatting", "WaitingForProcess"}, Events)
        Assert.True(IO.Directory.Exists(IO.Path.Combine(Folder, "E:")))
        Assert.False(LBARequired)

        Assert.True(NewDMS(Folder, 137438953473, LBARequired, New List(Of String)))
        Assert.True(LBARequired)
    End Sub

    <Fact>
    Public Sub NewWizardFailsWhenAToolFails()
        Dim Folder As String = NewWorkFolder()
        IO.File.WriteAllText("format", "#!/bin/sh" & vbLf & "exit 1" & vbLf)
        Process.Start("chmod", "+x format").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Folder & IO.Path.PathSeparator & StandInsOnPath)

        Assert.False(NewDMS(Folder, 1, False, New List(Of String)))
    End Sub

    <Fact>
    Public Sub LogAppendAppendsALine()
        NewWorkFolder()
        Dim Wizard As New HackWizard
        Assert.True(Wizard.LogAppend("logs", "wizard.log", "first"))
        Assert.True(Wizard.LogAppend("logs", "wizard.log", "second"))
        Assert.Equal({"first", "second"}, IO.File.ReadAllLines("logs/wizard.log"))
    End Sub

    <Fact>
    Public Sub GenerateSigWritesTheDigestAndBacksUpTheOldSig()
        NewWorkFolder()
        Dim Wizard As New HackWizard
        IO.File.WriteAllText("song.mp3", "hello" & vbLf)
        IO.File.WriteAllText("song.sig", "old")

        Assert.True(Wizard.GenerateSig("song.mp3", "song.sig", "backup"))
        Assert.Equal("b1946ac92492d2347c6235b4d2611184", String.Concat(IO.File.ReadAllBytes("song.sig").Select(Function(B) B.ToString("x2"))))
        Assert.Equal("old", IO.File.ReadAllText("backup/song.sig"))
        Assert.False(Wizard.GenerateSig("missing.mp3", "song.sig", "backup"))
    End Sub
End Class
