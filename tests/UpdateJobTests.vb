' 更新の仕事を利用者と同じように確かめるテストです。ビルドした更新プログラムを一時フォルダーに写し、
' Xvfb の上で mono で起動し、http_proxy で stubs/ の更新サーバーの代役に向け、
' ボタンとメッセージを xdotool で押して、結果をフォルダー・本体の代役の記録・プロセスから読みます。
Public Class UpdateJobTests
    Implements IDisposable

    ''' <summary>
    ''' Climbs four folders up from the test's output folder to reach the repository root, where
    ''' both the built updater under src and the stub builds under stubs are found.
    ''' </summary>
    Private Shared ReadOnly repoRoot As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' Each test gets its own fresh temporary folder, because xUnit creates a new instance of the
    ''' class for every test and disposes it afterwards.
    ''' </summary>
    Private ReadOnly work As String = Directory.CreateTempSubdirectory("MANDARA10Update").FullName
    Private ReadOnly appDir As String = Path.Combine(work, "app")
    Private ReadOnly releaseDir As String = Path.Combine(work, "release")
    ''' <summary>
    ''' The port is only known to have been free when FreePort ran, and the same value goes to both
    ''' the server's arguments and the updater's http_proxy.
    ''' </summary>
    Private ReadOnly port As Integer = FreePort()
    Private server As Process
    Private updater As Process

    ''' <summary>
    ''' The app folder starts with the updater, its config and an old readme; the release holds a
    ''' new readme, a file in a subfolder and an empty folder, so unpacking has to carry over both
    ''' nested files and bare folder entries.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(appDir)
        Directory.CreateDirectory(Path.Combine(releaseDir, "data"))
        Directory.CreateDirectory(Path.Combine(releaseDir, "empty"))
        For Each name As String In {"MANDARA10Update.exe", "MANDARA10Update.exe.config"}
            File.Copy(Path.Combine(repoRoot, "src", "bin", "Debug", "net48", name), Path.Combine(appDir, name))
        Next
        File.WriteAllText(Path.Combine(appDir, "readme.txt"), "old")
        File.WriteAllText(Path.Combine(releaseDir, "readme.txt"), "new")
        File.WriteAllText(Path.Combine(releaseDir, "data", "info.txt"), "info")
    End Sub

    <Fact>
    Public Sub UpdateUnpacksTheReleaseStartsTheMainProgramAndCloses()
        ' Only this test puts the main program stub into the release, so the stub can only run
        ' from appDir if the update unpacked it there.
        File.Copy(Path.Combine(repoRoot, "stubs", "MANDARA10", "bin", "Debug", "net48", "MANDARA10.exe"), Path.Combine(releaseDir, "MANDARA10.exe"))
        StartServer()
        StartUpdaterAndPressTheButton()
        AnswerMessage()

        Assert.True(updater.WaitForExit(30000), "the updater did not close")
        AssertReleaseUnpacked()
        ' This is polled rather than checked once, because the main program writes its log on its
        ' own schedule after the updater has already closed.
        WaitFor(Function() File.Exists(Path.Combine(appDir, "MANDARA10.log")), "the main program to record its start")
    End Sub

    <Fact>
    Public Sub UnreachableServerChangesNothingAndKeepsTheWindowOpen()
        ' Snapshot of every file and folder, so the test can show that a failed download leaves
        ' the app folder untouched.
        Dim before As String() = Directory.GetFileSystemEntries(appDir, "*", SearchOption.AllDirectories)
        ' No server is started, so nothing listens on the proxy port and the download cannot
        ' connect; the test then expects two messages to answer.
        StartUpdaterAndPressTheButton()
        AnswerMessage()
        AnswerMessage()

        ' The three-second wait is meant to time out: the window has to stay open after the
        ' failure.
        Assert.False(updater.WaitForExit(3000), "the updater closed")
        Assert.Equal(before, Directory.GetFileSystemEntries(appDir, "*", SearchOption.AllDirectories))
        Assert.Equal("old", File.ReadAllText(Path.Combine(appDir, "readme.txt")))
    End Sub

    <Fact>
    Public Sub MissingMainProgramIsReportedAfterTheUpdateAndTheWindowCloses()
        ' The server is running but the release has no MANDARA10.exe, so the unpack succeeds and
        ' starting the main program does not.
        StartServer()
        StartUpdaterAndPressTheButton()
        AnswerMessage()
        AnswerMessage()

        Assert.True(updater.WaitForExit(30000), "the updater did not close")
        AssertReleaseUnpacked()
        Assert.False(File.Exists(Path.Combine(appDir, "MANDARA10.log")))
    End Sub

    Private Sub AssertReleaseUnpacked()
        Assert.Equal("new", File.ReadAllText(Path.Combine(appDir, "readme.txt")))
        Assert.Equal("info", File.ReadAllText(Path.Combine(appDir, "data", "info.txt")))
        Assert.True(Directory.Exists(Path.Combine(appDir, "empty")))
    End Sub

    Private Sub StartServer()
        Dim info As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True}
        info.ArgumentList.Add(Path.Combine(repoRoot, "stubs", "UpdateServer", "bin", "Debug", "net48", "UpdateServer.exe"))
        info.ArgumentList.Add(releaseDir)
        info.ArgumentList.Add(port.ToString())
        server = Process.Start(info)
        ' Blocks until the server prints its "listening" line, so it is accepting connections
        ' before the updater makes its request.
        server.StandardOutput.ReadLine()
    End Sub

    Private Sub StartUpdaterAndPressTheButton()
        Dim info As New ProcessStartInfo("mono")
        info.ArgumentList.Add(Path.Combine(appDir, "MANDARA10Update.exe"))
        ' Every HTTP request from the updater goes through the stub server; MONO_IOMAP=all makes
        ' Mono accept backslashes and case differences in paths.
        info.Environment("http_proxy") = "http://127.0.0.1:" & port
        info.Environment("MONO_IOMAP") = "all"
        updater = Process.Start(info)
        Dim window As String = WaitForWindow("^MANDARA10Update$")
        ' The click lands at a fixed offset from the window's corner, so it depends on the form's
        ' layout.
        Xdotool("mousemove", "--window", window, "113", "47", "click", "1")
    End Sub

    Private Sub AnswerMessage()
        Dim ok As String = WaitForWindow("^OK$")
        Xdotool("mousemove", "--window", ok, "10", "10", "click", "1")
        ' Waits until the visible OK window is a different one or gone, so the next AnswerMessage
        ' cannot click this same box again while it is closing.
        WaitFor(Function() Xdotool("search", "--onlyvisible", "--name", "^OK$") <> ok, "the message to close")
    End Sub

    Private Shared Function WaitForWindow(ByVal name As String) As String
        Dim window As String = ""
        WaitFor(Function()
                    window = Xdotool("search", "--onlyvisible", "--name", name)
                    Return window <> ""
                End Function, "a window named " & name)
        Return window
    End Function

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        ' Polls every 200 ms for up to 30 seconds; Assert.Fail throws, and that is what ends the
        ' loop on a timeout.
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do Until condition()
            If Date.Now > deadline Then Assert.Fail("timed out waiting for " & what)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Private Shared Function Xdotool(ParamArray args As String()) As String
        Using xdotoolProcess As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True})
            Dim output As String = xdotoolProcess.StandardOutput.ReadToEnd()
            xdotoolProcess.WaitForExit()
            ' Keeps only the first line of output; when the search finds nothing the output is
            ' empty and this gives "", which WaitForWindow treats as not found yet.
            Return output.Split(ControlChars.Lf)(0)
        End Using
    End Function

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 makes the OS choose a free port, which is read back and then released
        ' for the server to use.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The updater or the server may still be running after a failed assertion, so they are
        ' stopped before the work folder is deleted.
        For Each running As Process In {updater, server}
            If running IsNot Nothing AndAlso Not running.HasExited Then running.Kill()
        Next
        Directory.Delete(work, True)
    End Sub
End Class
