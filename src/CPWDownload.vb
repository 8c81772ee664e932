Imports System.IO

Public Class CPWDownload
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Show()
        Me.BringToFront()
        Me.Refresh()
    End Sub

    Private Sub CPWDownload_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub BWFinished() Handles BackgroundWorker1.RunWorkerCompleted
        Debug.WriteLine("DONE!")
        Me.Close()
    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim sCommandLineArgs() As String
        sCommandLineArgs = System.Environment.GetCommandLineArgs()
        If My.Computer.FileSystem.FileExists(sCommandLineArgs(1) & "\CPWizardSetup.exe") Then
            Dim choice As String
            choice = MsgBox("CPWizard Install file already exists in download folder. Do you wish to re-download it? Click 'No' to use the existing download", MsgBoxStyle.YesNo, "CPWizard download Error.")
            If choice = MsgBoxResult.No Then
                Me.Close()
                Return
            ElseIf choice = MsgBoxResult.Yes Then
                File.Delete(sCommandLineArgs(1) & "\CPWizardSetup.exe")
            End If
        End If
        Try
            My.Computer.Network.DownloadFile(My.Settings.MainDownloadUrl, sCommandLineArgs(1) & "\CPWizardSetup.exe")
        Catch ex As Exception
            MsgBox("Error downloading file from Headsoft site. Click OK to continue to try backup site. Error message: " & ex.Message)
            Try
                My.Computer.Network.DownloadFile(My.Settings.BackupDownloadUrl, sCommandLineArgs(1) & "\CPWizardSetup.exe")
            Catch exb As Exception
                MsgBox("Error downloading backup download. Out of luck. Try manual download. Error message: " & exb.Message)
            End Try
        End Try
        Me.Close()
    End Sub
End Class
