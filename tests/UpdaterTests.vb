' Runs the built updater under Mono, as its users do, against an update server of the tests' own on 127.0.0.1.
' One class, so that the tests run one after another: the updater is single-instance.
Public Class UpdaterTests
    Implements IDisposable

    Private Const Title As String = "SELDANEX Software Update"
    ''' <summary>
    ''' Goes up four directories from the test binaries to the folder that holds src/bin/Debug/net48
    ''' with the built updater and stubs/app.sh.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' Each test gets its own fresh folder, which acts as the installation; Dispose deletes it with
    ''' everything the updater wrote there.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateTempSubdirectory("updater").FullName
    Private ReadOnly server As New HttpListener()
    Private ReadOnly served As New Dictionary(Of String, Byte())
    Private ReadOnly port As Integer
    ''' <summary>
    ''' Answer sends this served file in 1000-byte pieces with a pause after each, so a download
    ''' stays in progress long enough to interrupt.
    ''' </summary>
    Private slowFile As String
    ''' <summary>
    ''' Answer sends this served file without a Content-Length, so the updater has to read until the
    ''' response ends.
    ''' </summary>
    Private unsizedFile As String
    ''' <summary>
    ''' Serve counts every request on the listener thread with Interlocked, so tests can check
    ''' whether the updater contacted the server at all.
    ''' </summary>
    Private requests As Integer

    Public Sub New()
        ' Copies the updater executable and every file whose name begins with it.
        For Each f In Directory.GetFiles(Path.Combine(Root, "src", "bin", "Debug", "net48"), "SELDANEXSoftwareUpdater.exe*")
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(Root, "stubs", "app.sh"), Path.Combine(dir, "app.sh"))
        ' Binding to port 0 lets the system pick a free port; the probe is stopped at once so the
        ' HttpListener can claim that same port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server.Prefixes.Add("http://127.0.0.1:" & port & "/")
        server.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes GetContext throw, which ends the Serve loop.
        server.Close()
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Accepts requests one by one and gives each its own task, so a slow download does not hold up
    ''' the next request.
    ''' </summary>
    Private Sub Serve()
        While server.IsListening
            Dim context As HttpListenerContext
            Try
                context = server.GetContext()
            Catch ex As Exception
                Return
            End Try
            Interlocked.Increment(requests)
            Task.Run(Sub() Answer(context))
        End While
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        ' Strips the path prefix, so "/update-server.example/app.txt" becomes "app.txt"; a path
        ' such as "/elsewhere/files.txt" stays unchanged, matches no served name, and gets a 404.
        Dim name = context.Request.Url.AbsolutePath.Replace("/update-server.example/", "")
        Dim body As Byte() = Nothing
        If Not served.TryGetValue(name, body) Then
            context.Response.StatusCode = 404
            context.Response.Close()
            Return
        End If
        If name <> unsizedFile Then context.Response.ContentLength64 = body.Length
        Try
            ' For the slow file the 200,000 bytes go out as 200 pieces with a 100 ms sleep each,
            ' which takes about 20 s; any other file goes in one write.
            Dim chunk = If(name = slowFile, 1000, body.Length)
            For offset = 0 To body.Length - 1 Step chunk
                context.Response.OutputStream.Write(body, offset, Math.Min(chunk, body.Length - offset))
                If name = slowFile Then Thread.Sleep(100)
            Next
            context.Response.Close()
        Catch ex As Exception
            ' The updater went away during the download.
        End Try
    End Sub

    Private Function Url(name As String) As String
        Return "http://127.0.0.1:" & port & "/update-server.example/" & name
    End Function

    ' Serves the list of the given files under files.txt and returns its URL.
    Private Function ListOf(ParamArray names As String()) As String
        ' Each URL is on its own line ending in LF, with a trailing LF after the last one.
        served("files.txt") = Text.Encoding.ASCII.GetBytes(String.Join(vbLf, names.Select(AddressOf Url)) & vbLf)
        Return Url("files.txt")
    End Function

    Private Function Installed(name As String) As String
        Return Path.Combine(dir, name)
    End Function

    Private Function Start(ParamArray args As String()) As Process
        ' Runs mono with the updater path followed by the given arguments, inside the installation
        ' folder.
        Dim info As New ProcessStartInfo("mono", args.Prepend(Installed("SELDANEXSoftwareUpdater.exe"))) With {.WorkingDirectory = dir}
        info.Environment("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Runs xdotool to completion and returns its standard output as non-empty lines; standard
    ''' error is redirected only so it stays out of the test output.
    ''' </summary>
    Private Shared Function Xdotool(ParamArray args As String()) As String()
        Dim info As New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Split(vbLf, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ' Waits for the updater to end, pressing Return on its message boxes when asked to; fails if it runs on.
    Private Shared Sub AwaitExit(p As Process, seconds As Integer, Optional answerBoxes As Boolean = False)
        ' Polls every 300 ms, so message boxes are answered while the updater keeps running.
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not p.WaitForExit(300)
            If DateTime.Now > deadline Then
                p.Kill()
                Assert.Fail("the updater did not end within " & seconds & " s")
            End If
            If answerBoxes Then
                ' Matches windows titled exactly "Error" or "SELDANEXSoftwareUpdater" and presses
                ' Return in each.
                For Each w In Xdotool("search", "--name", "^(Error|SELDANEXSoftwareUpdater)$")
                    Xdotool("key", "--window", w, "Return")
                Next
            End If
        End While
    End Sub

    ''' <summary>
    ''' Gives a restart a second to write started.txt before checking whether the file exists.
    ''' </summary>
    Private Function Restarted() As Boolean
        Thread.Sleep(1000)
        Return File.Exists(Installed("started.txt"))
    End Function

    <Fact>
    Public Sub UpdateInstallsEveryListedFileAndRestartsTheApplication()
        Dim big(300 * 1024 - 1) As Byte
        Random.Shared.NextBytes(big)
        served("big.bin") = big
        served("app.txt") = Text.Encoding.ASCII.GetBytes("version 2")
        served("new.txt") = Text.Encoding.ASCII.GetBytes("a new file")
        served("unsized.txt") = Text.Encoding.ASCII.GetBytes("sent without its length")
        unsizedFile = "unsized.txt"
        File.WriteAllText(Installed("app.txt"), "version 1")
        File.WriteAllText(Installed("keep.txt"), "kept")

        ' Arguments: list URL, application to restart, and a file name passed through the third
        ' argument.
        AwaitExit(Start(ListOf("big.bin", "app.txt", "new.txt", "unsized.txt"), "app.sh", "keep.txt"), 60)

        For Each name In {"big.bin", "app.txt", "new.txt", "unsized.txt"}
            Assert.Equal(served(name), File.ReadAllBytes(Installed(name)))
        Next
        Assert.Equal("kept", File.ReadAllText(Installed("keep.txt")))
        ' The updater must leave no temp folder behind once the update has finished.
        Assert.False(Directory.Exists(Installed("temp")))
        Dim deadline = DateTime.Now.AddSeconds(10)
        While Not File.Exists(Installed("started.txt")) AndAlso DateTime.Now < deadline
            Thread.Sleep(200)
        End While
        ' The restarted application must have been given "/r".
        Assert.Equal("/r", File.ReadAllText(Installed("started.txt")).Trim())

        ' A file that can't be put in place ends the update with an error, not with a restart.
        File.Delete(Installed("started.txt"))
        ' A directory named like the download stops the downloaded file from being placed there.
        Directory.CreateDirectory(Installed("taken.txt"))
        served("taken.txt") = served("new.txt")
        AwaitExit(Start(ListOf("taken.txt"), "app.sh"), 60, answerBoxes:=True)
        Assert.False(Restarted())
    End Sub

    <Fact>
    Public Sub FailedDownloadDeletesTheNamedFilesAndKeepsTheInstalledOnes()
        served("app.txt") = Text.Encoding.ASCII.GetBytes("version 2")
        Dim missingFile = ListOf("app.txt", "missing.txt")
        ' Covers a list that names a file answered with 404, and a list URL that is itself
        ' answered with 404.
        For Each listUrl In {missingFile, Url("missing-list.txt")}
            File.WriteAllText(Installed("app.txt"), "version 1")
            File.WriteAllText(Installed("one.dll"), "one")
            File.WriteAllText(Installed("two.dll"), "two")

            ' The third argument names files separated by "|"; after a failed download these must
            ' be deleted while app.txt keeps version 1.
            AwaitExit(Start(listUrl, "app.sh", "one.dll|two.dll"), 60, answerBoxes:=True)

            Assert.False(File.Exists(Installed("one.dll")), listUrl)
            Assert.False(File.Exists(Installed("two.dll")), listUrl)
            Assert.Equal("version 1", File.ReadAllText(Installed("app.txt")))
            Assert.False(Directory.Exists(Installed("temp")), listUrl)
            Assert.False(Restarted(), listUrl)
        Next
    End Sub

    <Fact>
    Public Sub RefuseEndsAtOnceWithoutAnUpdateServerUrl()
        Dim before = Directory.GetFileSystemEntries(dir).Order().ToArray()
        ' Tries no arguments at all, then a URL on the test server but outside the
        ' update-server.example path.
        For Each args In New String()() {Array.Empty(Of String)(), New String() {"http://127.0.0.1:" & port & "/elsewhere/files.txt", "app.sh"}}
            AwaitExit(Start(args), 10)
        Next
        Thread.Sleep(1000)
        Assert.Equal(0, requests)
        ' Neither run may send a request or change anything in the installation folder.
        Assert.Equal(before, Directory.GetFileSystemEntries(dir).Order().ToArray())
    End Sub

    <Fact>
    Public Sub ClosingTheWindowDuringADownloadEndsTheProgram()
        served("slow.bin") = New Byte(200 * 1000 - 1) {}
        served("next.txt") = Text.Encoding.ASCII.GetBytes("next")
        slowFile = "slow.bin"
        Dim updater = Start(ListOf("slow.bin", "next.txt"), "app.sh")
        Dim window As String = Nothing
        Dim deadline = DateTime.Now.AddSeconds(20)
        ' Two requests mean files.txt has been read and the slow download has begun.
        While window Is Nothing OrElse requests < 2
            Assert.True(DateTime.Now < deadline, "no window or no download")
            Thread.Sleep(300)
            window = Xdotool("search", "--name", "^" & Title & "$").FirstOrDefault()
        End While
        ' xdotool --shell prints lines such as "WIDTH=400"; the text after "WIDTH=" is the width
        ' in pixels.
        Dim width = Xdotool("getwindowgeometry", "--shell", window).First(Function(l) l.StartsWith("WIDTH=")).Substring(6)
        ' Clicks 12 px in from the right edge and 10 px down from the top, where the window's
        ' close button is expected.
        Xdotool("mousemove", "--window", window, CStr(CInt(width) - 12), "10", "click", "1")

        AwaitExit(updater, 10)

        ' Neither the interrupted file nor the one after it may be installed, and the application
        ' must not restart.
        Assert.False(File.Exists(Installed("slow.bin")))
        Assert.False(File.Exists(Installed("next.txt")))
        Assert.False(Restarted())
    End Sub
End Class
