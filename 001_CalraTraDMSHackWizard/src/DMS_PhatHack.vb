''' <summary>
''' Prepares a disk as a new DMS: one primary partition, formatted FAT32, with Windows' diskpart and
''' format.
''' </summary>
Public Class DMS_PhatHack
    ''' <summary>2^28 sectors of 512 bytes: larger disks need 48-bit LBA.</summary>
    Private Const LBA28Limit As Long = 137438953472
    Private Const VolumeTimeoutSeconds As Integer = 30

    Public Event WaitingForWMI()
    Public Event ProcessRunning()
    Public Event CreatingPartitions()
    Public Event Formatting(ByVal DisplayText As String)

    ''' <summary>
    ''' Partitions and formats DMSDevice as a DMS on DriveLetter; False when a tool fails or the
    ''' volume never appears.
    ''' </summary>
    Public Function NewDMS(ByVal DriveLetter As String, ByVal DMSDevice As StorageDevice, ByVal StartupPath As String, ByRef LBARequired As Boolean) As Boolean
        LBARequired = DMSDevice.Size > LBA28Limit

        RaiseEvent CreatingPartitions()
        Dim ScriptFile As String = IO.Path.Combine(StartupPath, "DMSPartition.txt")
        IO.File.WriteAllLines(ScriptFile, {"select disk " & DMSDevice.Index, "clean", "create partition primary", "assign letter=" & DriveLetter})
        If Not RunTool("diskpart", "/s """ & ScriptFile & """") Then Return False

        ' The new volume shows once Windows has mounted it
        Dim Volume As String = DriveLetter & ":" & IO.Path.DirectorySeparatorChar
        Dim Waited As Stopwatch = Stopwatch.StartNew()
        Do
            RaiseEvent WaitingForWMI()
            If IO.Directory.Exists(Volume) Then Exit Do
            If Waited.Elapsed.TotalSeconds > VolumeTimeoutSeconds Then Return False
            Threading.Thread.Sleep(500)
        Loop

        RaiseEvent Formatting("Formatting drive " & DriveLetter & ": as FAT32...")
        Return RunTool("format", DriveLetter & ": /FS:FAT32 /Q /Y")
    End Function

    ''' <summary>
    ''' Asks whether DMSDevice may be erased and made a DMS, does it on Yes and tells the result.
    ''' </summary>
    Public Sub RunDMSWizard(ByVal OwnerForm As Form, ByVal DMSDevice As StorageDevice, ByVal StartupPath As String)
        Const Title As String = "DMS Hack Wizard"
        If MessageBox.Show(OwnerForm, "All data on " & DMSDevice.Model & " will be erased, and it will be made a DMS on drive " & DMSDevice.DriveLetter & ":." & vbCrLf & "Continue?",
                           Title, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Exit Sub
        End If

        Dim LBARequired As Boolean
        If NewDMS(DMSDevice.DriveLetter, DMSDevice, StartupPath, LBARequired) Then
            MessageBox.Show(OwnerForm, DMSDevice.Model & " is now a DMS on drive " & DMSDevice.DriveLetter & ":." &
                            If(LBARequired, vbCrLf & "The disk is larger than 128 GiB: the player needs 48-bit LBA to use it.", ""),
                            Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(OwnerForm, DMSDevice.Model & " could not be made a DMS.", Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>Runs a tool, raising ProcessRunning while it runs; True when it ends with 0.</summary>
    Private Function RunTool(ByVal Program As String, ByVal Arguments As String) As Boolean
        Try
            Using Tool As Process = Process.Start(New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .CreateNoWindow = True})
                Do
                    RaiseEvent ProcessRunning()
                Loop Until Tool.WaitForExit(250)
                Return Tool.ExitCode = 0
            End Using
        Catch ex As System.ComponentModel.Win32Exception
            ' The tool could not be started
            Return False
        End Try
    End Function
End Class
