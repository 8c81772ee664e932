Imports System.IO

Public Class CPWDownload
    ''' <summary>
    ''' Showing, raising and repainting the form during Load makes the window visible before any
    ''' download work begins.
    ''' </summary>
    Private Sub CPWDownload_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Show()
        Me.BringToFront()
        Me.Refresh()
    End Sub

    Private Sub CPWDownload_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Shown fires after the form is first displayed, so the download starts only once the
        ' window is on screen, and it runs off the UI thread.
        BackgroundWorker1.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' This runs on the UI thread after DoWork ends; e.Error carries only exceptions not caught in
    ''' DoWork, such as one from File.Delete.
    ''' </summary>
    Private Sub BWFinished(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        If e.Error IsNot Nothing Then MsgBox("Error downloading file. Error message: " & e.Error.Message)
        Debug.WriteLine("DONE!")
        Me.Close()
    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim sCommandLineArgs() As String
        sCommandLineArgs = System.Environment.GetCommandLineArgs()
        ' Element 0 is the program path, so the download folder is argument 1.
        If sCommandLineArgs.Length < 2 Then
            MsgBox("No download folder given. Start the program with the download folder on its command line.")
            Return
        End If
        If My.Computer.FileSystem.FileExists(sCommandLineArgs(1) & "\CPWizardSetup.exe") Then
            Dim choice As MsgBoxResult
            choice = MsgBox("CPWizard Install file already exists in download folder. Do you wish to re-download it? Click 'No' to use the existing download", MsgBoxStyle.YesNo, "CPWizard download Error.")
            If choice = MsgBoxResult.No Then
                ' DoWork runs on a worker thread, so Close is marshalled to the UI thread through
                ' Invoke.
                Me.Invoke(New Action(AddressOf Me.Close))
                Return
            ElseIf choice = MsgBoxResult.Yes Then
                File.Delete(sCommandLineArgs(1) & "\CPWizardSetup.exe")
            End If
        End If
        Try
            ' Any failure from the main settings URL falls through to one attempt at the backup
            ' URL.
            My.Computer.Network.DownloadFile(My.Settings.MainDownloadUrl, sCommandLineArgs(1) & "\CPWizardSetup.exe")
        Catch ex As Exception
            MsgBox("Error downloading file from Headsoft site. Click OK to continue to try backup site. Error message: " & ex.Message)
            Try
                My.Computer.Network.DownloadFile(My.Settings.BackupDownloadUrl, sCommandLineArgs(1) & "\CPWizardSetup.exe")
            Catch exb As Exception
                MsgBox("Error downloading backup download. Out of luck. Try manual download. Error message: " & exb.Message)
            End Try
        End Try
        ' The form closes whether either download succeeded or both failed.
        Me.Invoke(New Action(AddressOf Me.Close))
    End Sub
End Class
