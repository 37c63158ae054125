Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>The program's start, video playback, the update check and Race Studio's window.</summary>
<Collection("Local app data")>
Public Class AppTests

    ''' <summary>
    ''' Flags for reaching Form1's non-public instance fields and methods, so the tests can drive
    ''' the window's own steps without clicking its controls.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' GetField gives Nothing for a name Form1 lacks, so a misspelled name ends in a
    ''' NullReferenceException here rather than in a clear assertion.
    ''' </summary>
    Private Shared Function Member(Of T)(f As Form1, name As String) As T
        Return CType(GetType(Form1).GetField(name, Hidden).GetValue(f), T)
    End Function

    ''' <summary>
    ''' Any return value is dropped, and an exception thrown inside the method arrives wrapped in a
    ''' TargetInvocationException.
    ''' </summary>
    Private Shared Sub CallMember(f As Form1, name As String, ParamArray args As Object())
        GetType(Form1).GetMethod(name, Hidden).Invoke(f, args)
    End Sub

    ' Pumps the window's messages until the condition holds or the time is up.
    Private Shared Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
        ' With seconds = 5 and 20 ms sleeps, the loop runs at most about 250 times.
        Dim until = Date.UtcNow.AddSeconds(seconds)
        Do Until condition() OrElse Date.UtcNow > until
            ' DoEvents lets the form handle its pending messages on the test thread while the test
            ' waits.
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        ' The condition is checked once more after the deadline, so a state reached during the
        ' last sleep still passes.
        Return condition()
    End Function

    <Fact>
    Public Sub PlaysPausesAndSeeksAVideo()
        ' A fresh GUID per run keeps the clip from clashing with other runs in the shared temp
        ' folder.
        Dim clip = Path.Combine(Path.GetTempPath(), "talvalin_clip_" & Guid.NewGuid().ToString("N") & ".mp4")
        ' Needs ffmpeg on the PATH. It writes a 4 s, 320x180, 25 fps test pattern, and WaitForExit
        ' holds the test until the file is complete.
        Process.Start(New ProcessStartInfo("ffmpeg", "-loglevel error -f lavfi -i testsrc=duration=4:size=320x180:rate=25 -pix_fmt yuv420p " & clip) With {.UseShellExecute = False}).WaitForExit()
        Try
            ' The window's Load is left out: it looks for the trained data beside the test host.
            Using f As New Form1()
                ' Reading Handle creates the native window without showing the form.
                Dim unused = f.Handle
                CallMember(f, "OpenVideo", clip)
                Dim player = Member(Of LibVLCSharp.Shared.MediaPlayer)(f, "mediaPlayer")
                ' A known length and at least 1000 ms played show that playback really began. Up
                ' to 20 s are allowed for libVLC to start.
                Assert.True(WaitFor(Function() player.Length > 0 AndAlso player.Time >= 1000, 20))
                CallMember(f, "TogglePlayPause")
                Assert.True(WaitFor(Function() Not player.IsPlaying, 5))
                CallMember(f, "SeekVideoToSeconds", 3.0)
                ' Time is in milliseconds, so the 3.0 s seek may land anywhere within 0.3 s of
                ' 3000.
                Assert.True(WaitFor(Function() Math.Abs(player.Time - 3000) < 300, 10))
                player.Stop()
            End Using
        Finally
            ' Runs even when an assertion fails, so no clip is left behind.
            File.Delete(clip)
        End Try
    End Sub

    <Fact>
    Public Async Function UpdateCheckComparesTheVersionFileWithTheRunningVersion() As Task
        ' Port 0 makes the system pick a free port. Stopping the probe frees it again for the
        ' HttpListener below.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The lambda reads served when a request arrives, so changing it between checks changes
        ' the next answer.
        Dim served As String = "9.9.9"
        Using server As New HttpListener()
            server.Prefixes.Add($"http://127.0.0.1:{port}/")
            server.Start()
            ' Each run answers exactly one request and then closes it, so every check needs its
            ' own Task.Run.
            Dim answer = Sub()
                             Dim context = server.GetContext()
                             Dim body = System.Text.Encoding.UTF8.GetBytes($"{{""version"": ""{served}"", ""notes"": []}}")
                             context.Response.OutputStream.Write(body, 0, body.Length)
                             context.Response.Close()
                         End Sub
            Environment.SetEnvironmentVariable("TALVALIN_UPDATE_URL", $"http://127.0.0.1:{port}/version.json")
            Try
                Dim serving = Task.Run(answer)
                ' 9.9.9 is expected to be above the running version, so the check reports Newer.
                Assert.Equal(UpdateStatus.Newer, (Await UpdateChecker.CheckAsync()).Status)
                ' Awaiting the server task makes the first request finish before the second
                ' starts, and brings up any error it raised.
                Await serving
                ' Serving the running version itself must give UpToDate.
                served = UpdateChecker.CurrentVersion().ToString()
                serving = Task.Run(answer)
                Assert.Equal(UpdateStatus.UpToDate, (Await UpdateChecker.CheckAsync()).Status)
                Await serving
            Finally
                ' Cleared in Finally, so later tests see no override.
                Environment.SetEnvironmentVariable("TALVALIN_UPDATE_URL", Nothing)
            End Try
        End Using
    End Function

    <Fact>
    Public Sub RecycleFileMovesTheVideoToTheTrash()
        ' A scratch XDG_DATA_HOME moves the freedesktop trash to <data>/Trash, which the test can
        ' inspect and then delete.
        Dim data = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "talvalin_trash_" & Guid.NewGuid().ToString("N"))).FullName
        Dim video = Path.Combine(data, "lap 1.mp4"), before = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", data)
        Try
            Using f As New Form1()
                ' A second video of the same name is kept beside the first under another name.
                For Each name In {"lap 1.mp4", "lap 1.2.mp4"}
                    File.WriteAllText(video, name)
                    Assert.True(CBool(GetType(Form1).GetMethod("RecycleFile", Hidden).Invoke(f, {video})))
                    Assert.Equal(name, File.ReadAllText(Path.Combine(data, "Trash", "files", name)))
                    ' Both .trashinfo files record the original path, with the space
                    ' percent-encoded as %20.
                    Assert.Equal($"[Trash Info]|Path={data}/lap%201.mp4",
                                 String.Join("|", File.ReadAllLines(Path.Combine(data, "Trash", "info", name & ".trashinfo")).Take(2)))
                Next
            End Using
        Finally
            ' The old value is restored, even if it was unset (Nothing).
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", before)
            Directory.Delete(data, True)
        End Try
    End Sub

    <Fact>
    Public Sub ExportDoneOpensTheVideoAndItsFolderThroughTheDesktop()
        ' With no desktop set, xdg-open hands what it opens to the command in BROWSER.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "talvalin_open_" & Guid.NewGuid().ToString("N"))).FullName
        Dim seen = Path.Combine(folder, "seen.txt"), browser = Path.Combine(folder, "browser.sh"), video = Path.Combine(folder, "lap 1_clip.mp4")
        File.WriteAllText(video, "")
        ' The script appends its first argument as one line of seen.txt. vbLf keeps the script's
        ' line endings Unix-style.
        File.WriteAllText(browser, $"#!/bin/sh{vbLf}echo ""$1"" >> ""{seen}""{vbLf}")
        ' Without execute permission, xdg-open could not run the script.
        Process.Start("chmod", $"+x ""{browser}""").WaitForExit()
        Environment.SetEnvironmentVariable("BROWSER", browser)
        Try
            Using dlg As New frmExportDone(video, 10)
                For Each name In {"PlayVideo", "ShowInExplorer"}
                    GetType(frmExportDone).GetMethod(name, Hidden).Invoke(dlg, Nothing)
                Next
            End Using
            ' The openers may finish after the dialog is disposed, so the test waits until both
            ' lines are written.
            Assert.True(WaitFor(Function() File.Exists(seen) AndAlso File.ReadAllLines(seen).Length = 2, 10))
            ' The folder path is a prefix of the video path and so is shorter. Sorting by length
            ' gives a fixed order whichever opener finished first.
            Assert.Equal({folder, video}, File.ReadAllLines(seen).OrderBy(Function(l) l.Length))
        Finally
            Environment.SetEnvironmentVariable("BROWSER", Nothing)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub FindsRaceStudiosWindowByItsTitle()
        ' A plain form whose title follows Race Studio's pattern and whose bounds are known.
        Using rs3 As New Form With {.Text = "Race Studio 3 [Track - Kärntenring - Kart 7 - 2024, May 18 2:03 PM]",
                                   .StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(60, 50, 800, 600)}
            rs3.Show()
            Dim rs As New RaceStudioWindow()
            ' Polled, because the window becomes findable only after its messages are processed.
            Assert.True(WaitFor(Function() rs.FindNow(), 5))
            ' "2024, May 18 2:03 PM" is expected to parse to 14:03 on that day.
            Assert.Equal(#2024-05-18 14:03:00#, Rs3SessionTitle.TryParse(rs.GetTitle()).Start)
            Assert.Equal("Kärntenring", Rs3SessionTitle.TryParse(rs.GetTitle()).Track)
            Assert.False(rs.IsMinimized())
            Dim b = rs.GetBounds()
            Assert.Equal(New Point(60, 50), b.Location)
            ' The channel list: the window's left quarter, below its title and toolbars.
            Assert.Equal(New Rectangle(60, 170, b.Width \ 4, b.Height - 120), rs.ChannelPanelRegion())
            rs3.Hide()
            ' Once the form is hidden, FindNow must stop finding it.
            Assert.True(WaitFor(Function() Not rs.FindNow(), 5))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutRaceStudioASavedRegionIsStillCaptured()
        ' This test expects no Race Studio window to be open.
        Dim rs As New RaceStudioWindow()
        Assert.False(rs.FindNow())
        Assert.Equal(Rectangle.Empty, rs.ChannelPanelRegion())
        Dim bmp As Bitmap = Nothing
        ' The sessions panel needs the window, but capturing an explicit screen rectangle does
        ' not.
        Assert.False(rs.TryCaptureSessionsPanel(bmp))
        Assert.True(rs.TryCapture(New Rectangle(0, 0, 40, 20), bmp))
        ' Using disposes the bitmap that TryCapture handed back.
        Using bmp
            Assert.Equal(New Size(40, 20), bmp.Size)
        End Using
    End Sub
End Class
