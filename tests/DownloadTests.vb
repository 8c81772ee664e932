'Runs the built program as a user would, against stubs/site served on this machine.
Public Class DownloadTests
    Implements IDisposable

    Private Shared ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Site As String = Path.Combine(Here, "..", "..", "..", "..", "stubs", "site")
    Private Const MainFile As String = "download/cpwizard/CPWizardSetup.exe"
    Private Const BackupFile As String = "PublicCloud/Software/ArchivedDownloads/CPWizardSetup.exe"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty random temporary
    ''' folder, which Dispose deletes with its contents.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Download As String = Path.Combine(Folder, "CPWizardSetup.exe")
    Private ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        ' Binding to port 0 lets the system choose a free port; the listener is stopped so that
        ' the Python server started next can bind the same number.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Server = Start("python3", "-m http.server " & Port & " --bind 127.0.0.1 --directory """ & Site & """")
        ' Tries to connect up to 100 times, 100 ms apart, so it waits about ten seconds for the
        ' server; if the server never answers, the constructor goes on and the tests fail later.
        For i = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Point rewrites a config file shared by all tests, so each test first restores both
        ' settings to the normal site paths.
        Point(MainFile, BackupFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Directory.Delete(Folder, True)
    End Sub

    Private Shared Function Start(file As String, arguments As String) As Process
        Dim info As New ProcessStartInfo(file, arguments) With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    'Points the two download settings of the program's config at paths of the served site.
    Private Sub Point(main As String, backup As String)
        Dim config = Path.Combine(Here, "CPWDownload.exe.config")
        Dim text = File.ReadAllText(config)
        text = Regex.Replace(text, "(MainDownloadUrl.*\s*<value>)[^<]*", "${1}http://127.0.0.1:" & Port & "/" & main)
        text = Regex.Replace(text, "(BackupDownloadUrl.*\s*<value>)[^<]*", "${1}http://127.0.0.1:" & Port & "/" & backup)
        File.WriteAllText(config, text)
    End Sub

    'Starts the program on the folder, clicks the named button of its message box, if any, and waits for its end.
    Private Sub Run(Optional button As String = Nothing)
        Using program = Start("mono", """" & Path.Combine(Here, "CPWDownload.exe") & """ " & Folder)
            ' xdotool waits for a window titled exactly as the button and clicks inside it. The
            ' 30-second timeout stops it if none appears, giving a nonzero exit code that fails
            ' the last assertion.
            Dim click = If(button Is Nothing, Nothing, Start("timeout", "30 xdotool search --sync --name ^" & button & "$ mousemove --window %1 5 5 click 1"))
            If Not program.WaitForExit(60000) Then program.Kill()
            Assert.True(program.HasExited AndAlso program.ExitCode = 0, "the program did not end")
            If click IsNot Nothing Then click.WaitForExit() : Assert.Equal(0, click.ExitCode)
        End Using
    End Sub

    Private Shared Function Served(file As String) As Byte()
        Return IO.File.ReadAllBytes(Path.Combine(Site, file))
    End Function

    <Fact>
    Public Sub DownloadsFromMainSiteIntoEmptyFolder()
        Run()
        Assert.Equal(Served(MainFile), File.ReadAllBytes(Download))
    End Sub

    <Fact>
    Public Sub AsksBeforeReplacingAnExistingDownload()
        File.WriteAllText(Download, "the test's own")
        ' The existing file makes the program ask first: No must leave the file unchanged, and Yes
        ' must replace it with the served file.
        Run("No")
        Assert.Equal("the test's own", File.ReadAllText(Download))
        Run("Yes")
        Assert.Equal(Served(MainFile), File.ReadAllBytes(Download))
    End Sub

    <Fact>
    Public Sub FallsBackToBackupSiteWhenMainSiteFails()
        ' Only the main setting changes, so the file must come from the backup path after an OK
        ' message box.
        Point("missing", BackupFile)
        Run("OK")
        Assert.Equal(Served(BackupFile), File.ReadAllBytes(Download))
    End Sub
End Class
