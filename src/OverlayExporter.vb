' Cuts a clip out of a recording and, if asked, burns a rendered telemetry overlay and a trial
' badge into it by running an external ffmpeg process, found next to the application or on PATH.
' Video size, length, codec and creation time come from parsing the text ffmpeg prints when it
' opens a file. For an overlay export, ExportAsync works out the output size and overlay box, then
' tries each detected H.264 encoder in turn. Each attempt pipes raw BGRA overlay frames, drawn by
' FeedOverlay, into ffmpeg's standard input, where ffmpeg composites them over the source. The
' plain trim paths and the overlay path all end in RunFfmpegAsync, which turns ffmpeg's progress
' output into a 0 to 1 fraction, kills the process and deletes the output on cancellation, and
' returns Nothing or a message.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Trims a recording and optionally bakes the telemetry overlay into it,
''' writing a new file. The original recording is never modified.
''' </summary>
Public NotInheritable Class OverlayExporter

    ''' <summary>
    ''' No instances are created; everything used from outside is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Settings bag for ExportAsync; RunOnceAsync and FeedOverlay keep reading it while the encode
    ''' runs.
    ''' </summary>
    Public Class Options
        Public Property VideoPath As String
        Public Property OutputPath As String
        ''' <summary>
        ''' Must be present and loaded when IncludeOverlay is true, otherwise ExportAsync returns a
        ''' message before starting ffmpeg.
        ''' </summary>
        Public Property Data As TelemetryData
        ''' <summary>The video's own clock minus track time.</summary>
        Public Property OffsetSeconds As Double
        ''' <summary>Where the exported clip starts within the recording.</summary>
        Public Property StartSeconds As Double
        ''' <summary>Length of the exported clip in seconds. Zero means
        ''' up to the end of the recording.</summary>
        Public Property DurationSeconds As Double
        ''' <summary>Show the overlay only for the first three minutes of
        ''' the clip and add a watermark.</summary>
        Public Property TrialMode As Boolean
        ''' <summary>
        ''' Nothing is allowed; ExportAsync and FeedOverlay each fall back to a new OverlaySettings.
        ''' </summary>
        Public Property Style As OverlaySettings
        ''' <summary>
        ''' Passed with Style and Data to OverlayRenderer.ResolveBounds, which returns the overlay
        ''' box.
        ''' </summary>
        Public Property CustomX As Double?
        Public Property CustomY As Double?
        ''' <summary>Width the finished video is scaled to. Zero or at
        ''' least the source width leaves the source size unchanged.</summary>
        Public Property OutputWidth As Integer
        ''' <summary>When false the overlay is skipped and the result is a
        ''' trim, resized if an output width is set.</summary>
        Public Property IncludeOverlay As Boolean = True
        ''' <summary>Copy the trimmed portion without re-encoding. Only used
        ''' without overlay, scaling and watermark.</summary>
        Public Property FastCopy As Boolean
    End Class

    ''' <summary>
    ''' Owns a temporary PNG on disk. The file must outlive the ffmpeg run that reads it, which the
    ''' Using block in ExportAsync ensures, and Dispose deletes it.
    ''' </summary>
    Private NotInheritable Class Watermark
        Implements IDisposable

        ''' <summary>PNG with a transparent background, sized to the
        ''' output frame.</summary>
        Public ReadOnly Property FilePath As String
        ''' <summary>Top left corner of the watermark in the frame.</summary>
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer

        ''' <summary>
        ''' Only Create builds instances, after the PNG has been written.
        ''' </summary>
        Private Sub New(imagePath As String, atX As Integer, atY As Integer)
            FilePath = imagePath
            X = atX
            Y = atY
        End Sub

        ''' <summary>
        ''' Both ratios apply to the shorter side of the output frame. For 1920x1080: edge =
        ''' CInt(1080 * 0.045) = 49 px high, margin = CInt(1080 * 0.025) = 27 px; the Math.Max
        ''' floors of 20 and 8 take over on small frames.
        ''' </summary>
        Private Const EdgeRatio As Double = 0.045
        Private Const MarginRatio As Double = 0.025
        Private Const StatusText As String = "TRIAL"

        ''' <summary>
        ''' Measures the text first, sizes a pill-shaped badge to fit it, draws it on a transparent
        ''' bitmap, saves that as PNG and places it in the bottom right corner.
        ''' </summary>
        Public Shared Function Create(outW As Integer, outH As Integer) As Watermark
            Dim shortSide As Integer = Math.Min(outW, outH)
            Dim edge As Integer = Math.Max(20, CInt(shortSide * EdgeRatio))
            Dim margin As Integer = Math.Max(8, CInt(shortSide * MarginRatio))
            Dim chip As Single = CSng(edge * 0.36) ' padding at both ends of the badge
            Using nameFont = New Font("Segoe UI", edge * 0.52F, FontStyle.Bold, GraphicsUnit.Pixel),
                  statusFont = New Font("Segoe UI", edge * 0.3F, FontStyle.Bold, GraphicsUnit.Pixel),
                  typo = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
                ' The first word is measured with its trailing space; without
                ' MeasureTrailingSpaces the typographic format drops it and the second word would
                ' butt against the first.
                typo.FormatFlags = typo.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
                Dim rs3W, syncW, statusW As Single
                ' The badge width depends on these text widths, so they are measured on a
                ' throwaway 1x1 bitmap before the real bitmap can be created.
                Using probe = New Bitmap(1, 1), g = Graphics.FromImage(probe)
                    rs3W = g.MeasureString("RS3 ", nameFont, PointF.Empty, typo).Width
                    syncW = g.MeasureString("Sync", nameFont, PointF.Empty, typo).Width
                    statusW = g.MeasureString(StatusText, statusFont, PointF.Empty, typo).Width
                End Using
                Dim spaceW As Single = chip * 0.8F
                ' Padding, three text widths and a gap, rounded up so no glyph is clipped; with
                ' edge 49, chip is 17.64 px at each end and the gap 14.1 px.
                Dim badgeW As Integer = CInt(Math.Ceiling(chip + rs3W + syncW + spaceW + statusW + chip))
                ' 32-bit ARGB cleared to transparent, so only the pill and the text cover the
                ' video.
                Using mark = New Bitmap(badgeW, edge, PixelFormat.Format32bppArgb)
                    Using g = Graphics.FromImage(mark)
                        g.SmoothingMode = SmoothingMode.AntiAlias
                        g.TextRenderingHint = TextRenderingHint.AntiAlias
                        g.Clear(Color.Transparent)
                        Using outline = New GraphicsPath()
                            ' Alpha 150 of 255 keeps the dark pill see-through.
                            Using pill = New SolidBrush(Color.FromArgb(150, 11, 21, 32))
                                ' Two half circles of diameter edge - 1 (left one from 90 to 270
                                ' degrees, right one from 270 onward), joined by CloseFigure with
                                ' straight top and bottom lines, form the pill; the -1 keeps the
                                ' arcs inside the bitmap.
                                Dim d As Integer = edge - 1
                                outline.AddArc(0, 0, d, d, 90, 180)
                                outline.AddArc(badgeW - 1 - d, 0, d, d, 270, 180)
                                outline.CloseFigure()
                                g.FillPath(pill, outline)
                            End Using
                        End Using
                        ' Each font is centred vertically by its own line height, so the smaller
                        ' status text sits on the same middle line as the name.
                        Dim nameY As Single = (edge - nameFont.GetHeight(g)) / 2.0F
                        Dim statusY As Single = (edge - statusFont.GetHeight(g)) / 2.0F
                        Using white = New SolidBrush(Color.FromArgb(235, 255, 255, 255)),
                              orange = New SolidBrush(Color.FromArgb(235, 255, 112, 20)),
                              dim_ = New SolidBrush(Color.FromArgb(210, 200, 210, 220))
                            ' Each string starts where the previous measured width ends, so the
                            ' layout matches the width computed for the bitmap.
                            g.DrawString("RS3 ", nameFont, white, chip, nameY, typo)
                            g.DrawString("Sync", nameFont, orange, chip + rs3W, nameY, typo)
                            g.DrawString(StatusText, statusFont, dim_, chip + rs3W + syncW + spaceW, statusY, typo)
                        End Using
                        ' A GUID in the name keeps simultaneous exports from writing over each
                        ' other's badge.
                        Dim pngPath As String = Path.Combine(Path.GetTempPath(),
                                                             $"talvalin_watermark_{Guid.NewGuid():N}.png")
                        mark.Save(pngPath, ImageFormat.Png)
                        ' Bottom right placement: for 1920x1080 with edge 49 and margin 27, Y =
                        ' 1080 - 49 - 27 = 1004 and X = 1920 - badgeW - 27.
                        Return New Watermark(pngPath, outW - badgeW - margin, outH - edge - margin)
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Errors are swallowed, so a failed delete leaves the PNG in the temp folder instead of
        ''' failing the export.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                File.Delete(FilePath)
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Rate of the piped overlay frames, independent of the source frame rate; the -framerate
    ''' argument and the frame timing in FeedOverlay both depend on it.
    ''' </summary>
    Private Const OverlayFps As Integer = 30
    ''' <summary>
    ''' Measured in clip time, i.e. from StartSeconds, not from the start of the recording.
    ''' </summary>
    Private Const TrialSegmentSeconds As Double = 180

    ''' <summary>
    ''' Prefers an ffmpeg folder beside the application, then walks PATH in order; appending ""
    ''' turns a missing PATH into one empty entry, and the Try skips entries that Path.Combine
    ''' rejects. Returns Nothing when nothing is found, which every caller checks.
    ''' </summary>
    Public Shared Function FindFfmpeg() As String
        Dim local As String = Path.Combine(AppContext.BaseDirectory, "ffmpeg", "ffmpeg.exe")
        If File.Exists(local) Then Return local
        For Each entry In (Environment.GetEnvironmentVariable("PATH") & "").Split(Path.PathSeparator)
            Try
                Dim candidate As String = Path.Combine(entry.Trim(), "ffmpeg.exe")
                If File.Exists(candidate) Then Return candidate
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>Seconds formatted for ffmpeg's -ss / -t.</summary>
    Private Shared Function Secs(seconds As Double) As String
        ' Invariant culture keeps a dot separator on any locale, and "0.###" gives at most three
        ' decimals: 12.34567 becomes "12.346", 5 becomes "5".
        Return seconds.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Fields stay 0 or "" when the report lacks them; callers detect that through Width and
    ''' DurationSeconds.
    ''' </summary>
    Friend Class VideoInfo
        Public Width As Integer
        Public Height As Integer
        Public DurationSeconds As Double
        Public Codec As String = ""
    End Class

    ''' <summary>Size, length and codec, read from what ffmpeg reports
    ''' when it opens the recording.</summary>
    Friend Shared Function ProbeVideo(ffmpeg As String, videoPath As String) As VideoInfo
        ' ffmpeg run with only an input exits with an error but still prints the stream details,
        ' and RunAndCapture includes standard error, so the report can be parsed.
        Dim report As String = RunAndCapture(ffmpeg, $"-hide_banner -i {Quote(videoPath)}")
        Dim info As New VideoInfo
        ' Hours, minutes and fractional seconds: "00:01:02.50" gives 0 + 60 + 2.5 = 62.5.
        Dim dur As Match = Regex.Match(report, "Duration:\s*(\d+):(\d+):(\d+(?:\.\d+)?)")
        If dur.Success Then
            info.DurationSeconds =
                Integer.Parse(dur.Groups(1).Value) * 3600.0 +
                Integer.Parse(dur.Groups(2).Value) * 60.0 +
                Double.Parse(dur.Groups(3).Value, Globalization.CultureInfo.InvariantCulture)
        End If
        ' The first word after the first "Video:" is taken, lowercased, e.g. "hevc".
        Dim codec As Match = Regex.Match(report, "Video:\s*(\w+)")
        If codec.Success Then info.Codec = codec.Groups(1).Value.ToLowerInvariant()
        ' "Video: hevc (...), yuv420p(tv), 2560x1080, ..."
        Dim size As Match = Regex.Match(report, "Video:.*?,\s*(\d{2,5})x(\d{2,5})")
        If size.Success Then
            info.Width = Integer.Parse(size.Groups(1).Value)
            info.Height = Integer.Parse(size.Groups(2).Value)
        End If
        ' Returns an object even when nothing matched; ExportAsync treats Width 0 as unreadable.
        Return info
    End Function

    ''' <summary>Encoder arguments to try in order until one produces a
    ''' file. lowerQuality is added to each encoder's quality value.</summary>
    Private Shared Function PickEncoders(ffmpeg As String, outputPixels As Long,
                                         lowerQuality As Integer) As List(Of String)
        ' Three hardware encoders are listed first, then libx264, then h264_mf as the last resort.
        ' The spaces around each name match whole encoder names in the listing. lowerQuality
        ' raises each quantizer, so ExportAsync's 6 when scaling turns libx264's CRF 18 into 24.
        Dim listing As String = RunAndCapture(ffmpeg, "-hide_banner -encoders")
        Dim result As New List(Of String)
        If listing.Contains(" h264_nvenc ") Then _
            result.Add($"-c:v h264_nvenc -preset p5 -cq {19 + lowerQuality} -b:v 0")
        If listing.Contains(" h264_qsv ") Then _
            result.Add($"-c:v h264_qsv -global_quality {20 + lowerQuality}")
        If listing.Contains(" h264_amf ") Then _
            result.Add($"-c:v h264_amf -rc cqp -qp_i {20 + lowerQuality} -qp_p {20 + lowerQuality}")
        If listing.Contains(" libx264 ") Then _
            result.Add($"-c:v libx264 -preset veryfast -crf {18 + lowerQuality}")
        If listing.Contains(" h264_mf ") Then
            ' Bitrate scales with the pixel count: 20 Mbit at 4K, at least 4 Mbit.
            Dim mBits As Integer = Math.Max(4, CInt(20 * outputPixels / (3840.0 * 2160)))
            result.Add($"-c:v h264_mf -b:v {mBits}M")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Standard output is drained asynchronously while standard error is read to its end, so
    ''' neither pipe fills and stalls the child. The result is standard output followed by standard
    ''' error.
    ''' </summary>
    Private Shared Function RunAndCapture(exe As String, args As String) As String
        Dim psi As New ProcessStartInfo(exe, args) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardError = True,
            .RedirectStandardOutput = True
            }
        Using proc = Process.Start(psi)
            Dim out As Task(Of String) = proc.StandardOutput.ReadToEndAsync()
            Dim err As String = proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            Return out.Result & err
        End Using
    End Function

    ''' <summary>
    ''' Wraps the path in double quotes and backslash-escapes any quote inside, so the whole path
    ''' reaches ffmpeg as one argument.
    ''' </summary>
    Friend Shared Function Quote(path As String) As String
        Return """" & path.Replace("""", "\""") & """"
    End Function

    ''' <summary>Time of the last keyframe at or before the requested
    ''' point, or 0. A stream-copied cut can only start on a keyframe.</summary>
    Public Shared Function KeyframeAtOrBefore(videoPath As String, seconds As Double) As Double
        ' Points near the start return 0 without starting ffmpeg. ffmpeg decodes only keyframes
        ' (-skip_frame nokey) in a window ending just after the target; showinfo prints each
        ' frame's pts_time, and -copyts keeps those times on the recording's own clock so they
        ' compare directly with seconds.
        If seconds <= 0.05 Then Return 0
        Dim ffmpeg As String = FindFfmpeg()
        If ffmpeg Is Nothing Then Return 0
        ' A 12 s window is tried first; if it holds no keyframe, a 90 s one. For seconds = 100 the
        ' scans cover 88 to 100.05, then 10 to 100.05.
        For Each lookback As Double In {12.0, 90.0}
            Dim scanFrom As Double = Math.Max(0, seconds - lookback)
            Dim report As String = RunAndCapture(ffmpeg,
                $"-hide_banner -copyts -skip_frame nokey -ss {Secs(scanFrom)} " &
                $"-t {Secs(seconds - scanFrom + 0.05)} " &
                $"-i {Quote(videoPath)} -map 0:v:0 -vf showinfo -f null -")
            Dim nearby As List(Of Double) =
                (From m As Match In Regex.Matches(report, "pts_time:(-?[0-9.]+)")
                 Select t = Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
                 Where t <= seconds + 0.0005).ToList()
            If nearby.Count > 0 Then Return Math.Max(0, nearby.Max())
            ' Once the window already starts at 0, a longer lookback cannot find anything new.
            If scanFrom <= 0 Then Exit For
        Next
        Return 0
    End Function

    ''' <summary>The creation time kept in the file's metadata, as UTC.
    ''' Nothing if absent or before 2005.</summary>
    Public Shared Function EmbeddedCreationTime(videoPath As String) As Date?
        ' Any failure, including a missing ffmpeg or file, yields Nothing. The six captured digit
        ' groups are joined into yyyyMMddHHmmss, so TryParseExact rejects impossible values such
        ' as month 13; fractional seconds and any zone suffix are ignored and the result is
        ' labelled UTC.
        Try
            Dim ffmpeg As String = FindFfmpeg()
            If ffmpeg Is Nothing OrElse Not File.Exists(videoPath) Then Return Nothing
            Dim report As String = RunAndCapture(ffmpeg, $"-hide_banner -i {Quote(videoPath)}")
            Dim kept As Match = Regex.Match(report,
                "creation_time\s*:\s*(\d{4})-(\d{2})-(\d{2})[T ](\d{2}):(\d{2}):(\d{2})")
            If kept.Success Then
                Dim stamp As Date
                If Date.TryParseExact(
                       String.Concat((From i As Integer In Enumerable.Range(1, 6) Select kept.Groups(i).Value)),
                       "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture,
                       Globalization.DateTimeStyles.None, stamp) AndAlso stamp.Year >= 2005 Then
                    Return Date.SpecifyKind(stamp, DateTimeKind.Utc)
                End If
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Negative input shows as 0:00. Under an hour the format is m:ss (75 s gives "1:15"),
    ''' otherwise h:mm:ss (3725 s gives "1:02:05").
    ''' </summary>
    Friend Shared Function FormatLength(seconds As Double) As String
        Dim span As TimeSpan = TimeSpan.FromSeconds(Math.Max(0, seconds))
        Return If(span.TotalHours >= 1, span.ToString("h\:mm\:ss"), span.ToString("m\:ss"))
    End Function

    ''' <summary>Trim only, no overlay. Stream copy, no re-encoding.
    ''' Returns Nothing on success, otherwise a short message.</summary>
    Public Shared Async Function TrimCopyAsync(videoPath As String, outputPath As String,
                                               keepStart As Double, keepEnd As Double,
                                               progress As IProgress(Of Double),
                                               ct As Threading.CancellationToken) As Task(Of String)
        Dim ffmpeg As String = FindFfmpeg()
        If ffmpeg Is Nothing Then Return "ffmpeg was not found."
        Dim duration As Double = keepEnd - keepStart
        ' Less than half a second is refused before ffmpeg runs.
        If duration <= 0.5 Then Return "There would be nothing left of the video."
        ' One report serves both the codec check and the creation time.
        Dim ffProbe = Await Task.Run(Function() RunAndCapture(ffmpeg, $"-hide_banner -i {Quote(videoPath)}"))
        ' -ss before -i seeks to a keyframe; video and audio are copied.
        ' Metadata is kept with the creation time moved to the cut, and
        ' HEVC in MP4 or MOV gets the hvc1 tag.
        Dim codec As Match = Regex.Match(ffProbe, "Video:\s*(\w+)")
        ' Some players only recognise HEVC in MP4 or MOV under the hvc1 tag, so the tag is added
        ' only for that codec and those extensions.
        Dim tag As String =
            If(codec.Success AndAlso codec.Groups(1).Value.ToLowerInvariant() = "hevc" AndAlso
               (Path.GetExtension(outputPath).ToLowerInvariant() = ".mp4" OrElse
                Path.GetExtension(outputPath).ToLowerInvariant() = ".mov"), "-tag:v hvc1 ", "")
        Dim creation As String = ""
        ' The token after creation_time is parsed with AssumeUniversal, so a value without a zone
        ' counts as UTC. It is moved forward by keepStart (90 s for a cut at 1:30) and written
        ' with six fractional digits and a Z.
        Dim stamp As Match = Regex.Match(ffProbe, "creation_time\s*:\s*(\S+)")
        If stamp.Success Then
            Dim moment As DateTimeOffset
            If DateTimeOffset.TryParse(stamp.Groups(1).Value, Globalization.CultureInfo.InvariantCulture,
                                       Globalization.DateTimeStyles.AssumeUniversal, moment) Then _
                creation = String.Format(Globalization.CultureInfo.InvariantCulture, "-metadata creation_time={0:yyyy-MM-ddTHH:mm:ss.ffffff}Z ",
                                         moment.ToUniversalTime().AddSeconds(keepStart))
        End If
        ' -ss before -i seeks the input; the optional audio map (0:a?) lets files without sound
        ' succeed; -map_metadata 0 copies the source metadata, and the later -metadata
        ' creation_time overrides that one field.
        Dim args As String =
            $"-hide_banner -y -loglevel error -nostats -progress pipe:1 -ss {Secs(keepStart)} -i {Quote(videoPath)} " &
            $"-t {Secs(duration)} -map 0:v:0 -map 0:a? -c copy {tag}-map_metadata 0 {creation}{Quote(outputPath)}"
        progress?.Report(0)
        ' No feed is passed, so RunFfmpegAsync closes standard input at once.
        Dim ending As String = Await RunFfmpegAsync(ffmpeg, args, duration, outputPath, Nothing, progress, ct)
        If ending Is Nothing Then
            ' A stream copy that came out much shorter or longer than asked is not kept.
            Dim trimmed As VideoInfo = Await Task.Run(Function() ProbeVideo(ffmpeg, outputPath))
            ' A copy can only start on a keyframe, so its length may differ; more than 1.5 s off
            ' counts as failure. An unreadable result probes as 0 s and fails the same way.
            If trimmed Is Nothing OrElse Math.Abs(trimmed.DurationSeconds - duration) > 1.5 Then
                ending = $"The trimmed copy came out {FormatLength(If(trimmed IsNot Nothing, trimmed.DurationSeconds, 0))} " &
                         $"long instead of {FormatLength(duration)}, so it wasn't used."
            End If
        End If
        ' Every failure, including the length check, removes the partial output.
        If ending IsNot Nothing Then
            Try
                File.Delete(outputPath)
            Catch
            End Try
        End If
        Return ending
    End Function

    ''' <summary>Exports the clip, or just trims it, and overlays the
    ''' telemetry. Returns Nothing on success, otherwise a short error
    ''' message.</summary>
    Public Shared Async Function ExportAsync(opts As Options, progress As IProgress(Of Double),
                                             ct As Threading.CancellationToken) As Task(Of String)
        ' Probes the source, derives clip bounds and output size, creates the trial badge if
        ' needed, then hands off to the plain path or runs the overlay encode with encoder
        ' fallback.
        Dim ffmpeg As String = FindFfmpeg()
        If ffmpeg Is Nothing Then Return "ffmpeg was not found."
        Dim info As VideoInfo = Await Task.Run(Function() ProbeVideo(ffmpeg, opts.VideoPath))
        If info Is Nothing OrElse info.Width <= 0 Then Return "Could not read the video's size."
        Dim clipStart As Double = Math.Max(0, opts.StartSeconds)
        ' A recording of 600 s, start 550 and duration 120 gives available = 50, so the clip is 50
        ' s; DurationSeconds 0 takes all 50 as well.
        Dim available As Double = Math.Max(0, info.DurationSeconds - clipStart)
        Dim clipDuration As Double = If(opts.DurationSeconds > 0,
            Math.Min(opts.DurationSeconds, available), available)
        If clipDuration <= 0.5 Then Return "Nothing to export from that position."
        If opts.IncludeOverlay AndAlso (opts.Data Is Nothing OrElse Not opts.Data.IsLoaded) _
                Then Return "There is no telemetry for the overlay."

        Dim outW As Integer = info.Width
        Dim outH As Integer = info.Height
        ' Only downscaling is done. Source 2560x1080 with OutputWidth 1281 gives outW = 1280 and
        ' outH = CInt(1080 * 1280 / 2560) = 540, both already even.
        Dim scaling As Boolean = opts.OutputWidth > 0 AndAlso opts.OutputWidth < info.Width
        If scaling Then
            ' Even size, otherwise some players refuse the stream.
            outW = (opts.OutputWidth \ 2) * 2
            outH = (CInt(info.Height * outW / info.Width) \ 2) * 2
        End If

        ' A plain stream copy gets no watermark, since that would need
        ' re-encoding.
        Dim fastCopy As Boolean = Not opts.IncludeOverlay AndAlso opts.FastCopy AndAlso Not scaling
        ' The badge is built at the output size, after scaling, so its coordinates match the
        ' frames it is laid over.
        Dim mark As Watermark = If(opts.TrialMode AndAlso Not fastCopy, Watermark.Create(outW, outH), Nothing)
        ' Using accepts Nothing; when a badge exists, its PNG is deleted on every return path,
        ' after ffmpeg has finished with it.
        Using mark
            If Not opts.IncludeOverlay Then
                Return Await ExportPlainAsync(ffmpeg, opts, info, clipStart, clipDuration,
                                              scaling, outW, outH, mark, progress, ct)
            End If

            Dim style As OverlaySettings = If(opts.Style, New OverlaySettings())
            Dim r As Rectangle = OverlayRenderer.ResolveBounds(outW, outH, style, opts.CustomX, opts.CustomY,
                                                               opts.Data)
            ' The overlay box is rounded down to even sizes and keeps its corner. The same w and h
            ' size both the rawvideo input and the frames FeedOverlay writes, so they must stay
            ' equal.
            Dim w As Integer = (r.Width \ 2) * 2
            Dim h As Integer = (r.Height \ 2) * 2
            Dim x As Integer = r.X
            Dim y As Integer = r.Y

            ' Returned unchanged when PickEncoders finds no usable encoder at all.
            Dim lastError As String = "No video encoder worked."
            ' Try each available encoder until one succeeds.
            Dim outPixels As Long = CLng(outW) * outH
            For Each encoder As String In
                (Await Task.Run(Function() PickEncoders(ffmpeg, outPixels, If(scaling, 6, 0))))
                If progress IsNot Nothing Then progress.Report(0)
                Dim ending As String = Await RunOnceAsync(ffmpeg, opts, encoder, clipStart, clipDuration, w, h,
                                                          x, y, If(scaling, outW, 0), outH, mark,
                                                          progress, ct)
                ' Success or cancellation ends the loop at once; any other error deletes the
                ' partial file and the next encoder is tried, and the last error is what the
                ' caller sees.
                If ending Is Nothing OrElse ending = "Cancelled." Then Return ending
                lastError = ending
                Try
                    File.Delete(opts.OutputPath)
                Catch
                End Try
            Next
            Return lastError
        End Using
    End Function

    ''' <summary>
    ''' Input 0 is the recording, input 1 the overlay frames on standard input and input 2 the badge
    ''' PNG when there is one. The filter graph optionally scales input 0, lays input 1 at x,y, then
    ''' lays the badge on top; eof_action=repeat holds the last overlay frame if the pipe ends
    ''' before the video does.
    ''' </summary>
    Private Shared Async Function RunOnceAsync(ffmpeg As String, opts As Options, encoder As String,
                                               start As Double, duration As Double,
                                               ovW As Integer, ovH As Integer, x As Integer, y As Integer,
                                               scaleToWidth As Integer, scaleToHeight As Integer,
                                               wm As Watermark,
                                               progress As IProgress(Of Double),
                                               ct As Threading.CancellationToken) As Task(Of String)
        Dim args As New StringBuilder()
        args.Append("-hide_banner -y -loglevel error -nostats -progress pipe:1 ")
        args.Append($"-ss {Secs(start)} -i {Quote(opts.VideoPath)} ")
        ' The overlay arrives as raw BGRA frames on standard input.
        args.Append($"-f rawvideo -pix_fmt bgra -video_size {ovW}x{ovH} -framerate {OverlayFps} -i - ")
        ' Added after the stdin input so the badge is always stream 2:v in the filter graph.
        If wm IsNot Nothing Then args.Append($"-i {Quote(wm.FilePath)} ")
        Dim filter As New StringBuilder()
        If scaleToWidth > 0 Then
            filter.Append(
                $"[0:v]scale={scaleToWidth}:{scaleToHeight}:flags=bicubic[bg];[bg][1:v]overlay={x}:{y}:eof_action=repeat:format=auto")
        Else
            filter.Append($"[0:v][1:v]overlay={x}:{y}:eof_action=repeat:format=auto")
        End If
        If wm IsNot Nothing Then
            ' Labels the first overlay's output [ov] and stacks the badge on it; either way the
            ' chain ends in the [v] appended below.
            filter.Append($"[ov];[ov][2:v]overlay={wm.X}:{wm.Y}:format=auto")
        End If
        args.Append($"-filter_complex ""{filter}[v]"" ")
        ' Only the composited [v] stream and the source audio are written; audio is copied without
        ' re-encoding and may be absent.
        args.Append("-map ""[v]"" -map 0:a? -c:a copy ")
        ' yuv420p is forced because the overlay is BGRA and players widely expect 4:2:0 H.264.
        args.Append($"{encoder} -pix_fmt yuv420p ")
        ' -t cuts the output to the clip length, which discards the extra overlay frames
        ' FeedOverlay sends.
        args.Append($"-t {Secs(duration)} -movflags +faststart ")
        args.Append(Quote(opts.OutputPath))

        ' The closure captures this run's settings; RunFfmpegAsync calls it on a pool thread once
        ' the process has started.
        Dim feed As Func(Of Process, Boolean) =
            Function(proc As Process) FeedOverlay(proc, start, duration, ovW, ovH, opts, ct)
        Return Await RunFfmpegAsync(ffmpeg, args.ToString(), duration, opts.OutputPath, feed, progress, ct)
    End Function

    ''' <summary>
    ''' Handles exports without overlay: a stream copy when allowed, otherwise a re-encode with
    ''' optional scaling and badge, using the same encoder fallback as ExportAsync.
    ''' </summary>
    Private Shared Async Function ExportPlainAsync(ffmpeg As String, opts As Options, info As VideoInfo,
                                                   start As Double, duration As Double, scaling As Boolean,
                                                   outW As Integer, outH As Integer, wm As Watermark,
                                                   progress As IProgress(Of Double),
                                                   ct As Threading.CancellationToken) As Task(Of String)
        Dim head As String = $"-hide_banner -y -loglevel error -nostats -progress pipe:1 -ss {Secs(start)} " &
                             $"-i {Quote(opts.VideoPath)} "
        Dim map As String = "-map 0:v:0 -map 0:a? "
        Dim tail As String = $"-t {Secs(duration)} -movflags +faststart {Quote(opts.OutputPath)}"
        ' Pure trim, no re-encoding
        If opts.FastCopy AndAlso Not scaling AndAlso wm Is Nothing Then
            ' Unlike TrimCopyAsync, only .mp4 outputs get the hvc1 tag here.
            Dim tag As String =
                If(info.Codec = "hevc" AndAlso Path.GetExtension(opts.OutputPath).Equals(".mp4",
                    StringComparison.OrdinalIgnoreCase), "-tag:v hvc1 ", "")
            progress?.Report(0)
            Return Await RunFfmpegAsync(ffmpeg, head & map & "-c copy " & tag & tail, duration,
                                        opts.OutputPath, Nothing, progress, ct)
        End If
        Dim filter As String
        ' The badge is input 1 here, after the source; scaling, when asked, runs first so the
        ' badge lands on the resized frame.
        If wm IsNot Nothing Then
            Dim bg As String = If(scaling, $"[0:v]scale={outW}:{outH}:flags=bicubic[bg];[bg]", "[0:v]")
            filter = $"-i {Quote(wm.FilePath)} -filter_complex ""{bg}[1:v]overlay={wm.X}:{wm.Y}:format=auto[v]"" -map ""[v]"" -map 0:a? "
        Else
            ' Without a badge a simple scale filter is enough, and the maps come from map.
            filter = map & If(scaling, $"-vf scale={outW}:{outH}:flags=bicubic ", "")
        End If
        Dim lastError As String = "No video encoder worked."
        For Each encoder As String In (Await Task.Run(Function() PickEncoders(ffmpeg, CLng(outW) * outH, If(scaling, 6, 0))))
            If progress IsNot Nothing Then progress.Report(0)
            Dim ending As String = Await RunFfmpegAsync(ffmpeg,
                head & filter & encoder & " -pix_fmt yuv420p -c:a copy " & tail,
                duration, opts.OutputPath, Nothing, progress, ct)
            If ending Is Nothing OrElse ending = "Cancelled." Then Return ending
            lastError = ending
            Try
                File.Delete(opts.OutputPath)
            Catch
            End Try
        Next
        Return lastError
    End Function

    ''' <summary>
    ''' Starts ffmpeg, collects its errors, reports progress, optionally feeds standard input, and
    ''' waits. Returns Nothing on exit code 0, "Cancelled." on cancellation (output deleted),
    ''' otherwise ffmpeg's error text or its exit code.
    ''' </summary>
    Private Shared Async Function RunFfmpegAsync(ffmpeg As String, args As String, duration As Double,
                                                 outputPath As String, feed As Func(Of Process, Boolean),
                                                 progress As IProgress(Of Double),
                                                 ct As Threading.CancellationToken) As Task(Of String)
        Dim psi As New ProcessStartInfo(ffmpeg, args) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        Using proc As New Process() With {.StartInfo = psi}
            Dim errText As New StringBuilder()
            ' With -loglevel error, standard error holds only the errors, which become the
            ' returned message.
            AddHandler proc.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then errText.AppendLine(e.Data)
            AddHandler proc.OutputDataReceived,
                Sub(sender, e)
                    Dim position As Long
                    If e.Data IsNot Nothing AndAlso e.Data.StartsWith("out_time_us=") AndAlso
                       Long.TryParse(e.Data.Substring(12), position) AndAlso position >= 0 Then
                        progress?.Report(Math.Min(1.0, position / 1000000.0 / duration))
                    End If
                End Sub

            proc.Start()
            ' Both streams are read asynchronously before any feeding starts, so full pipes cannot
            ' stall ffmpeg while frames are being written.
            proc.BeginErrorReadLine()
            proc.BeginOutputReadLine()
            If feed IsNot Nothing Then
                ' The feed's Boolean result is not used; ffmpeg's exit code decides success.
                Await Task.Run(Function() feed(proc))
            Else
                ' Nothing will be written, so standard input is closed straight away.
                proc.StandardInput.Close()
            End If
            ' The cancellation exception is swallowed here; the next check handles cancellation,
            ' whether it came before or during the wait.
            If Not ct.IsCancellationRequested Then
                Try
                    Await proc.WaitForExitAsync(ct)
                Catch ex As OperationCanceledException
                    ' Handled below
                End Try
            End If
            If ct.IsCancellationRequested Then
                Try
                    ' The process is killed and given up to 5 s to exit so its hold on the output
                    ' file ends before the delete.
                    If Not proc.HasExited Then proc.Kill()
                    proc.WaitForExit(5000)
                Catch
                End Try
                Try
                    File.Delete(outputPath)
                Catch
                End Try
                Return "Cancelled."
            End If
            ' The parameterless WaitForExit also waits for the redirected output events to finish,
            ' so errText is complete before it is read.
            proc.WaitForExit()
            If proc.ExitCode <> 0 Then
                Dim detail As String = errText.ToString().Trim()
                Return If(detail = "", $"ffmpeg stopped with code {proc.ExitCode}.", detail)
            End If
            ' The last out_time value may fall short of the duration, so 1.0 is reported
            ' explicitly on success.
            progress?.Report(1.0)
            Return Nothing
        End Using
    End Function

    ''' <summary>Feeds the overlay as frames to standard input. Returns
    ''' false if cancelled or if ffmpeg stopped early, in which case
    ''' ffmpeg's own message explains more than the broken pipe.</summary>
    Private Shared Function FeedOverlay(proc As Process, start As Double, duration As Double,
                                        ovW As Integer, ovH As Integer, opts As Options,
                                        ct As Threading.CancellationToken) As Boolean
        ' One extra second of frames covers rounding at the end; a 10.02 s clip gives
        ' Ceiling(300.6) + 30 = 331 frames, and -t discards the surplus.
        Dim frameCount As Integer = CInt(Math.Ceiling(duration * OverlayFps)) + OverlayFps
        Try
            Dim pipe = proc.StandardInput.BaseStream
            ' One buffer of width x height x 4 bytes is reused for every frame; 400x200 needs
            ' 320,000 bytes.
            Dim frame(ovW * ovH * 4 - 1) As Byte
            For i As Integer = 0 To frameCount - 1
                ' Stops as soon as ffmpeg has exited, for instance after an encoder failure,
                ' instead of writing into a dead pipe.
                If ct.IsCancellationRequested OrElse proc.HasExited Then Return False
                ' Frame time on the video's clock minus the offset gives track time: start 60,
                ' frame 45 is 61.5 s, and with OffsetSeconds 2 the overlay shows track time 59.5.
                Dim displayTime = start + i / CDbl(OverlayFps) - opts.OffsetSeconds
                ' Frame 5400 is the first at or past 180 s; from there all-zero frames, which are
                ' fully transparent in BGRA, keep the stream going without an overlay.
                If opts.TrialMode AndAlso i / CDbl(OverlayFps) >= TrialSegmentSeconds Then
                    ' After the trial slice the overlay stays blank.
                    Array.Clear(frame, 0, frame.Length)
                    pipe.Write(frame, 0, frame.Length)
                    Continue For
                End If
                Using bmp As Bitmap = OverlayRenderer.RenderToBitmap(
                        ovW, ovH, opts.Data, displayTime, If(opts.Style, New OverlaySettings()), Nothing, False)
                    ' A 32bpp ARGB bitmap holds B, G, R, A in memory on little-endian systems,
                    ' matching ffmpeg's bgra, and its stride is exactly width x 4, so one block
                    ' copy fills the frame.
                    Dim data = bmp.LockBits(New Rectangle(0, 0, ovW, ovH), ImageLockMode.ReadOnly,
                                            PixelFormat.Format32bppArgb)
                    Try
                        Marshal.Copy(data.Scan0, frame, 0, frame.Length)
                    Finally
                        bmp.UnlockBits(data)
                    End Try
                End Using
                pipe.Write(frame, 0, frame.Length)
            Next
            ' Closing standard input marks the end of the overlay stream for ffmpeg.
            proc.StandardInput.Close()
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function
End Class
