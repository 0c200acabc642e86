''' <summary>
''' Runs the DMS hack wizard library's jobs from the command line, printing each event as it comes.
''' </summary>
Module Program
    Private WithEvents Wizard As New HackWizard

    Sub Main(ByVal Args() As String)
        Dim Verb As String = If(Args.Length > 0, Args(0), "")
        If Verb = "new" AndAlso Args.Length = 4 Then
            Dim LBARequired As Boolean
            Dim Result As Boolean = Wizard.NewWizard(Args(1), Nothing, Application.StartupPath, MakeDevice(Args), LBARequired)
            Console.WriteLine("NewDMS: " & Result & "; 48-bit LBA required: " & LBARequired)
        ElseIf Verb = "wizard" AndAlso Args.Length = 4 Then
            Wizard.NewWizard(Nothing, Application.StartupPath, MakeDevice(Args))
            Console.WriteLine("The wizard has ended")
        ElseIf Verb = "log" AndAlso Args.Length = 4 Then
            Console.WriteLine("LogAppend: " & Wizard.LogAppend(Args(1), Args(2), Args(3)))
        ElseIf Verb = "sig" AndAlso Args.Length = 4 Then
            Console.WriteLine("GenerateSig: " & Wizard.GenerateSig(Args(1), Args(2), Args(3)))
        Else
            Console.WriteLine("Usage: HackWizardExample new|wizard DRIVELETTER DISK SIZE" & vbLf &
                              "       HackWizardExample log DIR FILE TEXT" & vbLf &
                              "       HackWizardExample sig SOURCE DESTINATION BACKUPDIR")
            Environment.ExitCode = 1
        End If
    End Sub

    Private Function MakeDevice(ByVal Args() As String) As StorageDevice
        Return New StorageDevice With {.DriveLetter = Args(1), .Index = CInt(Args(2)), .Size = CLng(Args(3)), .Model = "Disk " & Args(2)}
    End Function

    Private Sub Wizard_CreatingPartitions() Handles Wizard.CreatingPartitions
        Console.WriteLine("event: CreatingPartitions")
    End Sub

    Private Sub Wizard_WaitingForProcess() Handles Wizard.WaitingForProcess
        Console.WriteLine("event: WaitingForProcess")
    End Sub

    Private Sub Wizard_WaitingForWMI() Handles Wizard.WaitingForWMI
        Console.WriteLine("event: WaitingForWMI")
    End Sub

    Private Sub Wizard_Formatting(ByVal DisplayText As String) Handles Wizard.Formatting
        Console.WriteLine("event: Formatting: " & DisplayText)
    End Sub
End Module
