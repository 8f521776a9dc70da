' Each test runs the built update.exe with mono in a copy of its output folder, on the X display that xvfb-run gives,
' serves the version text and update.zip itself from 127.0.0.1, and answers the window with xdotool.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' The test assembly's output folder, which holds its built files, with a trailing separator.
    ''' </summary>
    Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Four levels above the test output folder, taken to be the folder that holds src, stubs and
    ''' tests.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Bin, "../../../.."))
    ''' <summary>
    ''' The part of the output path below the tests folder: for Bin /r/tests/bin/Debug/x/ and Root
    ''' /r, this gives /bin/Debug/x/, so "src" &amp; Config names the matching src output.
    ''' </summary>
    Shared ReadOnly Config As String = Bin.Substring(Path.Combine(Root, "tests").Length)
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder, server and port.
    ''' </summary>
    ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly Server As New HttpListener()
    ReadOnly Requests As New List(Of String)
    ReadOnly Port As Integer
    ''' <summary>
    ''' The default update replaces data.txt's "old" and adds a top-level and a nested file, all
    ''' three of which the confirm test checks.
    ''' </summary>
    Dim Zip As Byte() = MakeZip("data.txt", "new", "new.txt", "added", "lang/zh.txt", "added")
    Dim Chunked As Boolean
    Dim Updater As Process

    Sub New()
        Directory.CreateDirectory(Dir)
        ' Copies the updater with its DLLs and the MainApp program from the same configuration's
        ' output, so the updater runs from Dir.
        For Each f In Directory.GetFiles(Path.Combine(Root, "src" & Config), "*.dll").Concat({Path.Combine(Root, "src" & Config, "update.exe"), Path.Combine(Root, "stubs/MainApp" & Config, "MainApp.exe")})
            File.Copy(f, InDir(Path.GetFileName(f)))
        Next
        File.WriteAllText(InDir("data.txt"), "old")
        ' Binding port 0 lets the system choose a free port; it is read and freed so that
        ' HttpListener can take it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start() : Port = CType(probe.LocalEndpoint, IPEndPoint).Port : probe.Stop()
        ' update.txt gives the updater the version URL on this server and names MainApp for the EX
        ' key.
        File.WriteAllText(InDir("update.txt"), "UP=http://127.0.0.1:" & Port & "/version.txt" & vbCrLf & "EX=MainApp" & vbCrLf)
        Server.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Server.Start()
        ' A background thread does not keep the test process alive after Dispose.
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    ' Serves version 2.0 and update.zip, the zip in two parts 1.5 s apart so that the progress branch runs;
    ' without Content-Length when Chunked, and update.zip not found when Zip is Nothing.
    Sub Serve()
        Try
            Do
                ' GetContext blocks until a request comes, and it throws when the server is
                ' stopped or closed, which ends the loop through the empty Catch blocks.
                Dim c = Server.GetContext()
                ' Test methods read this list from another thread.
                SyncLock Requests : Requests.Add(c.Request.Url.AbsolutePath) : End SyncLock
                ' Every path except /update.zip gets the version text.
                Dim body = If(c.Request.Url.AbsolutePath = "/update.zip", Zip, Text.Encoding.UTF8.GetBytes("VE=2.0" & vbCrLf & "ZP=http://127.0.0.1:" & Port & "/update.zip" & vbCrLf))
                If body Is Nothing Then c.Response.StatusCode = 404 : body = {}
                If Chunked Then c.Response.SendChunked = True Else c.Response.ContentLength64 = body.Length
                ' The first half goes out and is flushed before the rest: for the 20001-byte zip,
                ' 10000 bytes, then 10001.
                c.Response.OutputStream.Write(body, 0, body.Length \ 2)
                c.Response.OutputStream.Flush()
                ' This is a reference comparison, so only the zip pauses; when Zip is Nothing,
                ' body has become a new empty array, so a 404 does not pause.
                If body Is Zip Then Thread.Sleep(1500)
                c.Response.OutputStream.Write(body, body.Length \ 2, body.Length - body.Length \ 2)
                c.Response.Close()
            Loop
        Catch ex As HttpListenerException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Shared Function MakeZip(ParamArray namesAndTexts As String()) As Byte()
        Dim m As New MemoryStream()
        ' The archive must be disposed before ToArray so that its central directory is written;
        ' ToArray still works on the closed MemoryStream.
        Using z As New ZipArchive(m, ZipArchiveMode.Create)
            For i = 0 To namesAndTexts.Length - 1 Step 2
                Using w As New StreamWriter(z.CreateEntry(namesAndTexts(i)).Open())
                    w.Write(namesAndTexts(i + 1))
                End Using
            Next
        End Using
        Return m.ToArray()
    End Function

    Sub StartUpdater()
        Dim info As New ProcessStartInfo("mono", "update.exe") With {.WorkingDirectory = Dir, .UseShellExecute = False}
        ' MONO_IOMAP=all has Mono map Windows-style paths, meaning backslashes and case, for the
        ' updater's file access.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Updater = Process.Start(info)
    End Sub

    Shared Sub Xdotool(args As String)
        Process.Start("xdotool", args).WaitForExit()
    End Sub

    ' Waits for a visible window whose name is title (spaces at its ends left out), and gives its id.
    Shared Function WaitWindow(title As String) As String
        ' Polls 60 times, 500 ms apart, so it gives up after about 30 s plus xdotool's run time.
        For i = 1 To 60
            ' Prints one "id name" line for each visible window.
            Dim info As New ProcessStartInfo("sh", "-c ""for w in $(xdotool search --onlyvisible --name .); do echo $w $(xdotool getwindowname $w); done""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            For Each line In Process.Start(info).StandardOutput.ReadToEnd().Split(ChrW(10))
                ' The leading space anchors the match to the whole name after the id, and the
                ' first field is the window id.
                If line.EndsWith(" " & title) Then Return line.Split(" "c)(0)
            Next
            Thread.Sleep(500)
        Next
        Throw New TimeoutException("no window " & title)
    End Function

    ' Answers the updater's message box with Return and waits for the updater to end.
    Sub AnswerMessage()
        Xdotool("key --window " & WaitWindow("update") & " Return")
        Assert.True(Updater.WaitForExit(15000), "the updater did not end")
    End Sub

    Sub WaitDownloaded()
        ' This window only appears once update.zip has been fully downloaded.
        WaitWindow("升级成功！按确定完成升级。")
    End Sub

    Function InDir(name As String) As String
        Return Path.Combine(Dir, name)
    End Function

    <Fact>
    Sub WithoutUpdateTxt_SaysSoAndCloses()
        File.Delete(InDir("update.txt"))
        StartUpdater()
        WaitWindow("软件升级")
        AnswerMessage()
        Assert.Empty(Requests)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Sub NewerVersion_DownloadsUpdateZipAndWaitsForConfirm(chunked As Boolean)
        Me.Chunked = chunked
        ' New Byte(20000) makes 20001 bytes, and seed 1 makes them the same on every run.
        Zip = New Byte(20000) {}
        Call New Random(1).NextBytes(Zip)
        StartUpdater()
        WaitDownloaded()
        Assert.Equal(Zip, File.ReadAllBytes(InDir("update.zip")))
        Assert.Equal({"/version.txt", "/update.zip"}, Requests)
        ' The updater is still waiting for the user to confirm.
        Assert.False(Updater.HasExited)
    End Sub

    ' stored: the version that the main program stored; serverState: "down", "no zip" or "up".
    <Theory, InlineData("2.0", "up", "/version.txt"), InlineData("10.0", "up", "/version.txt"),
        InlineData("0", "down", ""), InlineData("0", "no zip", "/version.txt /update.zip")>
    Sub NoNewerVersionOrNoServer_EndsWithoutUpdateZip(stored As String, serverState As String, requested As String)
        ' With "10.0" the test expects no download, which holds only if versions are compared as
        ' numbers, since as text "10.0" sorts below "2.0".
        SaveSetting("MainApp", "Settings", "myset_000", stored)
        If serverState = "down" Then Server.Stop()
        If serverState = "no zip" Then Zip = Nothing
        Try
            StartUpdater()
            AnswerMessage()
        Finally
            ' Removing the setting even on failure keeps it from reaching later tests.
            DeleteSetting("MainApp", "Settings", "myset_000")
        End Try
        Assert.False(File.Exists(InDir("update.zip")))
        Assert.Equal(requested, String.Join(" ", Requests))
    End Sub

    <Fact>
    Sub Confirm_AppliesUpdateAndStartsMainProgram()
        StartUpdater()
        WaitDownloaded()
        ' Clicks inside the confirm button, 10 pixels from its corner.
        Xdotool("mousemove --window " & WaitWindow("确定") & " 10 10 click 1")
        Assert.True(Updater.WaitForExit(15000), "the updater did not end")
        Assert.Equal("new", File.ReadAllText(InDir("data.txt")))
        Assert.Equal("added", File.ReadAllText(InDir("new.txt")))
        Assert.Equal("added", File.ReadAllText(InDir("lang/zh.txt")))
        Assert.False(File.Exists(InDir("update.zip")))
        Assert.False(Directory.Exists(InDir("tempUnzip")))
        ' MainApp runs on its own after the updater ends, so the test polls 40 × 250 ms, up to 10
        ' s.
        For i = 1 To 40
            If File.Exists(InDir("started.txt")) Then Return
            Thread.Sleep(250)
        Next
        Assert.Fail("the main program was not started")
    End Sub

    <Fact>
    Sub Confirm_WithBrokenZip_SaysErrorAndKeepsFiles()
        Zip = Text.Encoding.ASCII.GetBytes("no zip")
        StartUpdater()
        WaitDownloaded()
        Xdotool("mousemove --window " & WaitWindow("确定") & " 10 10 click 1")
        ' The bad zip makes the updater show an error box, which is answered here.
        AnswerMessage()
        Assert.Equal("old", File.ReadAllText(InDir("data.txt")))
        Assert.False(File.Exists(InDir("new.txt")))
        Assert.False(File.Exists(InDir("started.txt")))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' Ends an updater that a test left waiting, for example after the download test.
        If Updater IsNot Nothing AndAlso Not Updater.HasExited Then Updater.Kill()
        Server.Close()
        Directory.Delete(Dir, True)
    End Sub
End Class
