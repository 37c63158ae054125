Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>Export and trim through ffmpeg on clips made here, and the export dialog's range choices.</summary>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder, and Dispose
    ''' removes it.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "talvalin_export_" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly ffmpeg As String = OverlayExporter.FindFfmpeg()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Errors are ignored, so a file still in use cannot fail a test that has already passed.
        Try : Directory.Delete(dir, True) : Catch : End Try
    End Sub

    Private Sub Run(args As String)
        ' -y lets ffmpeg overwrite its output, which Clip and Frame need because each reuses one
        ' file name. The exit code is not read, so a failed command shows up only when its output
        ' is opened or probed.
        Using p = Process.Start(New ProcessStartInfo(ffmpeg, "-v error -y " & args) With {.UseShellExecute = False, .CreateNoWindow = True})
            p.WaitForExit()
        End Using
    End Sub

    Private Function Out(name As String) As String
        Return Path.Combine(dir, name)
    End Function

    ' A white clip with sound and a keyframe every second, recorded at 10:00 UTC.
    Private Function Clip(seconds As Integer, Optional size As String = "320x180") As String
        Dim f = Out("clip.mp4")
        ' The lavfi colour and sine sources give picture and sound. At 30 fps, keyint=30 with
        ' scenecut off puts a keyframe on every whole second, and the keyframe and trim tests rely
        ' on that. creation_time is the value the trim test expects to move forward.
        Run($"-f lavfi -i color=c=white:s={size}:r=30:d={seconds} -f lavfi -i sine=d={seconds} -c:v libx264 -x264-params keyint=30:scenecut=0 " &
            $"-pix_fmt yuv420p -c:a aac -metadata creation_time=2024-05-18T10:00:00Z ""{f}""")
        Return f
    End Function

    Private Function Frame(video As String, at As Double) As Bitmap
        Dim png = Out("frame.png")
        ' With -ss before -i, ffmpeg seeks in the input. The invariant culture keeps a decimal
        ' point in the time.
        Run($"-ss {at.ToString(CultureInfo.InvariantCulture)} -i ""{video}"" -frames:v 1 ""{png}""")
        Using b As New Bitmap(png)
            ' A Bitmap opened from a file keeps that file locked. So a copy is returned and the
            ' original disposed, which leaves frame.png free for the next call to overwrite.
            Return New Bitmap(b)
        End Using
    End Function

    Private Shared Function Telemetry(seconds As Integer) As TelemetryData
        ' This gives ten samples per second at a steady speed of 100 and 5000 RPM, with no lap
        ' starts.
        Return New TelemetryData With {.SamplePeriodSeconds = 0.1, .DurationSeconds = seconds,
            .Samples = Enumerable.Range(0, seconds * 10).Select(Function(i) New TelemetrySample With {.Time = i / 10.0, .Speed = 100, .RPM = 5000}).ToArray()}
    End Function

    Private Shared Function Dark(b As Bitmap, p As Point) As Boolean
        ' On the white clips, anything drawn on top reads as dark.
        Return b.GetPixel(p.X, p.Y).GetBrightness() < 0.5
    End Function

    <Fact>
    Public Sub ProbeVideo_ReadsSizeLengthAndCodec()
        Dim info = OverlayExporter.ProbeVideo(ffmpeg, Clip(3))
        Assert.Equal({320, 180}, {info.Width, info.Height})
        Assert.InRange(info.DurationSeconds, 2.9, 3.1)
        Assert.Equal("h264", info.Codec)
    End Sub

    <Fact>
    Public Sub KeyframeAtOrBefore_FindsTheLastKeyframeUpToThePoint()
        Dim f = Clip(4)
        ' With keyframes on whole seconds, 2.5 goes back to 2 and 1.9 to 1. 3.0 stays at 3,
        ' because a keyframe at the point itself counts.
        Assert.Equal(2.0, OverlayExporter.KeyframeAtOrBefore(f, 2.5), 3)
        Assert.Equal(3.0, OverlayExporter.KeyframeAtOrBefore(f, 3.0), 3)
        Assert.Equal(1.0, OverlayExporter.KeyframeAtOrBefore(f, 1.9), 3)
    End Sub

    <Fact>
    Public Async Function TrimCopyAsync_KeepsThePartAskedForAndMovesTheCreationTime() As Task
        Dim f = Clip(5), trimmed = Out("trimmed.mp4")
        ' Nothing back means success. The cut from 2 to 4 s leaves about 2 s, and the embedded
        ' creation time moves 2 s later, to the cut's start.
        Assert.Null(Await OverlayExporter.TrimCopyAsync(f, trimmed, 2, 4, Nothing, CancellationToken.None))
        Assert.InRange(OverlayExporter.ProbeVideo(ffmpeg, trimmed).DurationSeconds, 1.9, 2.25)
        Assert.Equal(#2024-05-18 10:00:02#, OverlayExporter.EmbeddedCreationTime(trimmed).Value)
        ' Where the culture's time separator is not a colon, the time is still written. The trim
        ' takes the culture with it, and this thread gets its own back before waiting.
        Dim culture = CultureInfo.CurrentCulture, trimming As Task(Of String)
        ' fi-FI separates hours, minutes and seconds with periods, so a time formatted through the
        ' current culture would have no colons.
        CultureInfo.CurrentCulture = New CultureInfo("fi-FI")
        Try
            trimming = OverlayExporter.TrimCopyAsync(f, Out("fi.mp4"), 2, 4, Nothing, CancellationToken.None)
        Finally
            ' The culture is restored before the Await, so this thread and later tests run under
            ' their own culture. This holds even if starting the trim throws.
            CultureInfo.CurrentCulture = culture
        End Try
        Assert.Null(Await trimming)
        Assert.Equal(#2024-05-18 10:00:02#, OverlayExporter.EmbeddedCreationTime(Out("fi.mp4")).Value)
        ' A span of 0.4 s is refused with this message instead of producing a file.
        Assert.Equal("There would be nothing left of the video.",
                     Await OverlayExporter.TrimCopyAsync(f, Out("none.mp4"), 2, 2.4, Nothing, CancellationToken.None))
    End Function

    <Fact>
    Public Async Function ExportAsync_BakesTheOverlayIntoAClipOfTheChosenLength() As Task
        Dim done = Out("overlay.mp4"), style As New OverlaySettings
        ' The telemetry runs 10 s and the clip 5 s. StartSeconds 1 and DurationSeconds 3 cut the
        ' output to about 3 s.
        Dim opts As New OverlayExporter.Options With {.VideoPath = Clip(5), .OutputPath = done, .Data = Telemetry(10),
            .OffsetSeconds = 1, .StartSeconds = 1, .DurationSeconds = 3, .Style = style}
        Assert.Null(Await OverlayExporter.ExportAsync(opts, Nothing, CancellationToken.None))
        Assert.InRange(OverlayExporter.ProbeVideo(ffmpeg, done).DurationSeconds, 2.9, 3.1)
        ' The overlay fills its box, the bottom right corner: its middle is dark on the white picture.
        Dim box = OverlayRenderer.ResolveBounds(320, 180, style, Nothing, Nothing, opts.Data)
        Using b = Frame(done, 1)
            Assert.True(Dark(b, New Point(box.X + box.Width \ 2, box.Y + box.Height \ 2)))
            ' Halving both coordinates of the box's corner gives a point above and to the left of
            ' the box, where the white picture should show.
            Assert.False(Dark(b, New Point(box.X \ 2, box.Y \ 2)))
        End Using
    End Function

    <Fact>
    Public Async Function ExportAsync_InTrialModeWatermarksAndStopsTheOverlayAfter180Seconds() As Task
        Dim done = Out("trial.mp4"), style As New OverlaySettings With {.Anchor = OverlayAnchor.TopLeft}
        ' The clip runs 183 s, so frames exist on both sides of 180 s. Anchoring top left leaves
        ' the bottom right free for the watermark. With no start or length set, the whole clip is
        ' exported.
        Dim opts As New OverlayExporter.Options With {.VideoPath = Clip(183, "160x90"), .OutputPath = done, .Data = Telemetry(190),
            .OffsetSeconds = 1, .Style = style, .TrialMode = True}
        Assert.Null(Await OverlayExporter.ExportAsync(opts, Nothing, CancellationToken.None))
        Dim box = OverlayRenderer.ResolveBounds(160, 90, style, Nothing, Nothing, opts.Data)
        Dim middle As New Point(box.X + box.Width \ 2, box.Y + box.Height \ 2)
        ' Both frames go through frame.png in turn. That works because Frame returns a copy.
        Using before = Frame(done, 179), after = Frame(done, 181)
            Assert.True(Dark(before, middle))
            Assert.False(Dark(after, middle))
            ' The watermark's badge in the bottom right corner.
            Assert.True(Enumerable.Range(80, 72).Count(Function(x) Dark(after, New Point(x, 72))) > 20)
        End Using
    End Function

    <Fact>
    Public Async Function ExportAsync_ScalesToAnEvenSize() As Task
        Dim done = Out("small.mp4")
        Assert.Null(Await OverlayExporter.ExportAsync(New OverlayExporter.Options With {.VideoPath = Clip(4, "640x360"), .OutputPath = done,
            .IncludeOverlay = False, .OutputWidth = 321, .StartSeconds = 1, .DurationSeconds = 2}, Nothing, CancellationToken.None))
        Dim info = OverlayExporter.ProbeVideo(ffmpeg, done)
        Assert.Equal({320, 180}, {info.Width, info.Height})
        Assert.InRange(info.DurationSeconds, 1.9, 2.1)
    End Function

    <Fact>
    Public Async Function ExportAsync_FastCopyRunsToTheEnd() As Task
        Dim done = Out("copy.mp4")
        ' With no length, the copy runs from the keyframe at 2 s to the end at 5 s, about 3 s.
        Assert.Null(Await OverlayExporter.ExportAsync(New OverlayExporter.Options With {.VideoPath = Clip(5), .OutputPath = done,
            .IncludeOverlay = False, .FastCopy = True, .StartSeconds = 2}, Nothing, CancellationToken.None))
        Assert.InRange(OverlayExporter.ProbeVideo(ffmpeg, done).DurationSeconds, 2.9, 3.1)
    End Function

    <Fact>
    Public Async Function ExportAsync_CancelStopsAndLeavesNoFile() As Task
        Dim done = Out("cancelled.mp4")
        Using cts As New CancellationTokenSource()
            ' The token is already cancelled when the export starts. It returns "Cancelled." and
            ' leaves no output file.
            cts.Cancel()
            Assert.Equal("Cancelled.", Await OverlayExporter.ExportAsync(New OverlayExporter.Options With {.VideoPath = Clip(3), .OutputPath = done,
                .IncludeOverlay = False}, Nothing, cts.Token))
        End Using
        Assert.False(File.Exists(done))
    End Function

    ' Laps of 20, 15 and 15 s after a 10 s out lap; video time is telemetry time plus 2 s.
    Private Shared Function Choose(videoAt As Double, pick As Action(Of frmExportRange)) As ExportChoice
        ' In telemetry time the laps run 0–10, 10–30, 30–45 and 45–60 s. With the 2 s offset they
        ' run 2–12, 12–32, 32–47 and 47–62 s in the video.
        Dim data As New TelemetryData With {.DurationSeconds = 60, .LapStarts = New List(Of Double) From {0, 10, 30, 45}}
        Dim chosen As ExportChoice = Nothing
        ' 2 is the video's offset from telemetry time, and the lambda reports the current video
        ' position. chosen stays Nothing unless ExportChosen is raised, and the last test relies
        ' on that to see a refusal.
        Using f As New frmExportRange(data, 2, Function() videoAt, 70, False, Nothing)
            AddHandler f.ExportChosen, Sub(c) chosen = c
            f.Show()
            pick(f)
            f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Export...").PerformClick()
        End Using
        Return chosen
    End Function

    Private Shared Function Radio(f As Form, text As String) As RadioButton
        Return f.Controls.OfType(Of RadioButton)().First(Function(r) r.Text.StartsWith(text))
    End Function

    Private Shared Sub AssertChoice(c As ExportChoice, start As Double, length As Double, tag As String)
        Assert.Equal({start, length}, {c.StartSeconds, c.DurationSeconds})
        Assert.Equal(tag, c.FileTag)
    End Sub

    <Fact>
    Public Sub ExportRange_LapChoicesRunFromThreeSecondsBeforeToThreeAfter()
        ' At video 20 s, which is telemetry 18 s, the current lap is lap 1. Its 12 to 32 s widened
        ' by 3 s on each side gives 9 to 35, 26 s long. Laps 2 and 3 tie at 15 s and lap 2 is
        ' taken: 29 to 50, 21 s long.
        AssertChoice(Choose(20, Sub(f) Radio(f, "The current lap").Checked = True), 9, 26, "lap1")
        AssertChoice(Choose(20, Sub(f) Radio(f, "The fastest lap").Checked = True), 29, 21, "fastest_lap2")
        ' From the out lap, which would start before the video, to the last lap.
        AssertChoice(Choose(20, Sub(f)
                                    Dim combos = f.Controls.OfType(Of ComboBox)().ToArray()
                                    ' Lap 0 less 3 s would start at -1, so the start is held at 0.
                                    ' Lap 3 ends at 62, and 3 s more gives 65.
                                    combos(0).SelectedIndex = 0
                                    combos(1).SelectedIndex = 3
                                End Sub), 0, 65, "laps0-3")
    End Sub

    <Fact>
    Public Sub ExportRange_CustomRangeWholeVideoSizeAndFastCopy()
        Dim c = Choose(20, Sub(f)
                               Dim boxes = f.Controls.OfType(Of TextBox)().ToArray()
                               ' "0:05" reads as 5 s and "20.5" as 20.5 s, so the length is 15.5
                               ' s. The last combo's third entry gives a width of 1280, and its
                               ' 720p also names the file.
                               boxes(0).Text = "0:05"
                               boxes(1).Text = "20.5"
                               f.Controls.OfType(Of ComboBox)().Last().SelectedIndex = 2
                           End Sub)
        AssertChoice(c, 5, 15.5, "clip_720p")
        Assert.Equal(1280, c.OutputWidth)
        ' A typed start or end is taken at once: the length follows it, and so does the end that
        ' follows the video.
        Choose(20, Sub(f)
                       Dim boxes = f.Controls.OfType(Of TextBox)().ToArray()
                       boxes(0).Text = "0:05"
                       ' OnTick is called directly, as a tick would call it. With the start typed,
                       ' the end follows the video position of 20 s and the length shows 15.
                       ' Typing an end of 0:40 then makes the length 35.
                       GetType(frmExportRange).GetMethod("OnTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {Nothing, EventArgs.Empty})
                       Assert.Equal({"0:20.0", "15"}, {boxes(1).Text, boxes(2).Text})
                       boxes(1).Text = "0:40"
                       Assert.Equal("35", boxes(2).Text)
                   End Sub)
        c = Choose(20, Sub(f)
                           Radio(f, "The whole video").Checked = True
                           f.Controls.OfType(Of CheckBox)().First(Function(b) b.Text.StartsWith("Include")).Checked = False
                       End Sub)
        ' The whole video comes back as start 0 and length 0, with no file tag.
        AssertChoice(c, 0, 0, "")
        Assert.True(c.FastCopy AndAlso Not c.IncludeOverlay)
        ' An end before the start is refused in the dialog.
        Assert.Null(Choose(20, Sub(f)
                                   Dim boxes = f.Controls.OfType(Of TextBox)().ToArray()
                                   boxes(0).Text = "0:30"
                                   ' An end at 10 s, before the 30 s start, means no choice is
                                   ' raised.
                                   boxes(1).Text = "0:10"
                               End Sub))
    End Sub
End Class
