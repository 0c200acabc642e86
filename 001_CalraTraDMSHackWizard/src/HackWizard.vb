Imports System.Timers
Imports System.Windows.Forms

Public Class HackWizard
    Dim m_StartupPath As String
    Private WithEvents m_Wizard As DMS_PhatHack
    Public Event WaitingForWMI()
    Public Event WaitingForProcess()
    Public Event CreatingPartitions()
    Public Event Formatting(ByVal DisplayText As String)

    Public Function NewWizard(ByVal OwnerForm As Form, ByVal StartupPath As String, ByVal DMSDevice As StorageDevice)
        m_StartupPath = StartupPath
        m_Wizard = New DMS_PhatHack()
        m_Wizard.RunDMSWizard(OwnerForm, DMSDevice, StartupPath)
        Return True
    End Function

    Public Function NewWizard(ByVal DriveLetter As String, ByVal OwnerForm As Windows.Forms.Form, ByVal StartupPath As String, ByVal DMSDevice As StorageDevice, ByRef LBARequired As Boolean)
        m_StartupPath = StartupPath
        m_Wizard = New DMS_PhatHack()
        Return m_Wizard.NewDMS(DriveLetter, DMSDevice, StartupPath, LBARequired)
    End Function

    Private Sub m_Wizard_CreatingPartitions() Handles m_Wizard.CreatingPartitions
        RaiseEvent CreatingPartitions()
    End Sub

    Private Sub m_Wizard_Formatting(ByVal DisplayText As String) Handles m_Wizard.Formatting
        RaiseEvent Formatting(DisplayText)
    End Sub

    Private Sub m_Wizard_ProcessRunning() Handles m_Wizard.ProcessRunning
        RaiseEvent WaitingForProcess()
    End Sub

    Private Sub m_Wizard_WaitingForWMI() Handles m_Wizard.WaitingForWMI
        RaiseEvent WaitingForWMI()
    End Sub

    Public Function LogAppend(ByVal LogDir As String, ByVal LogFile As String, ByVal TextToAppend As String) As Boolean
        Return AppendToLog(LogDir, LogFile, TextToAppend)
    End Function

    Public Function GenerateSig(ByVal SourceFile As String, ByVal DestinationSigFile As String, ByVal BackupPath As String) As Boolean
        Return GenerateSIGFile(SourceFile, DestinationSigFile, BackupPath)
    End Function
End Class
