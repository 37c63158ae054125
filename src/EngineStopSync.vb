' Aligns a video's clock to an engine revolution log by matching the engine note heard in the
' audio against the revolutions around moments when the engine falls from high revolutions to
' idle. FindAsync finds those stops in the log, then pulls audio chunks through ffmpeg, working
' back from the end of the video. Each chunk goes through TrackPitch. BestMatch then splits the
' pitch track into steady runs with FindRuns and calls ScanOffsets for every run-end and stop
' pairing. The first chunk that yields a High or Medium result ends the search, and every member
' is shared, so no state persists between calls.
Imports System.Threading

Public NotInheritable Class EngineStopSync
    '-- Audio analysis parameters
    Private Const SampleRate As Integer = 8000
    Private Const WindowSeconds As Double = 0.25
    Private Const HopSeconds As Double = 0.1
    Private Const LowHz As Integer = 20
    Private Const HighHz As Integer = 120
    ''' <summary>
    ''' A run must reach 16 dB to start but only 14 dB to continue, so a note hovering near the
    ''' threshold does not flicker on and off.
    ''' </summary>
    Private Const RunStartDb As Double = 16.0
    Private Const RunKeepDb As Double = 14.0
    Private Const MaxStepHz As Double = 8.0
    ''' <summary>
    ''' Misses count consecutive rejected frames; the fourth in a row, about 0.4 s at the 0.1 s hop,
    ''' closes the run.
    ''' </summary>
    Private Const MaxMisses As Integer = 3
    Private Const MinRunSeconds As Double = 3.0
    Private Const FitSeconds As Double = 10.0
    Private Const MinFitPoints As Integer = 25
    ''' <summary>
    ''' A range of plus or minus 4 s in 0.02 s steps gives 401 trial offsets per ratio.
    ''' </summary>
    Private Const SearchSeconds As Double = 4.0
    Private Const SearchStep As Double = 0.02
    Private Const MatchHz As Double = 3.0
    ''' <summary>
    ''' Caps each point's error so one outlier, or a time outside the log, adds at most 12 Hz to the
    ''' loss.
    ''' </summary>
    Private Const LossCapHz As Double = 12.0
    'Audio is listened to in chunks; the chunks overlap so that a
    'ten-second run is not cut in two, and a search stops by 30 minutes
    Private Const ChunkSeconds As Double = 240.0
    Private Const OverlapSeconds As Double = 20.0
    Private Const MaxSearchSeconds As Double = 1800.0
    'Pitch-to-revolution ratios that are tried (fundamental, half and double)
    Private Shared ReadOnly Ratios As Double() = New Double() {1.0, 0.5, 2.0}

    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    'Stops are read as engine revolutions that are high and then fall to idle
    Friend Shared Function FindRpmStops(ByVal t As Double(), ByVal r As Double()) As List(Of Double)
        Dim stops As New List(Of Double)
        ' Using the shorter array length keeps mismatched inputs from indexing past either array.
        Dim n As Integer = Math.Min(t.Length, r.Length)
        Dim i As Integer = 0
        While i < n
            ' A stop is a sample at 2500 or more followed within 4 s by one under 300; for
            ' example, 3000 at t=100 and then 250 at t=102 records a stop at 102.
            If r(i) >= 2500.0 Then
                'find where the revolutions drop to idle
                Dim j As Integer = i + 1
                ' Walks forward until the revolutions fall under 300, the 4 s window is passed, or
                ' the data ends.
                While j < n AndAlso (t(j) - t(i)) <= 4.0 AndAlso r(j) >= 300.0
                    j += 1
                End While
                ' The condition is rechecked because the loop may have ended on time or at the
                ' array end rather than on a drop to idle.
                If j < n AndAlso r(j) < 300.0 AndAlso (t(j) - t(i)) <= 4.0 Then
                    stops.Add(t(j))
                    Dim stopTime As Double = t(j)
                    i = j + 1
                    ' Skips samples within 5 s of the stop so that one drop is recorded once.
                    While i < n AndAlso t(i) - stopTime < 5.0
                        i += 1
                    End While
                    Continue While
                End If
            End If
            i += 1
        End While
        Return stops
    End Function

    'Returns the strongest frequency in the low band per frame, with its
    'tonal strength in dB over the noise floor
    Friend Shared Function TrackPitch(ByVal pcm As Short(), ByVal startSeconds As Double) As List(Of PitchPoint)
        ' At 8 kHz the window is 2000 samples, the hop is 800, and the grid holds the 101 whole-Hz
        ' frequencies from 20 to 120.
        Dim winLen As Integer = CInt(SampleRate * WindowSeconds)
        Dim hop As Integer = CInt(SampleRate * HopSeconds)
        Dim grid As Integer = HighHz - LowHz + 1
        'Goertzel coefficients on the 1-Hz grid (narrow band, cheap)
        Dim coeffs As Double() = New Double(grid - 1) {}
        For g As Integer = 0 To grid - 1
            ' Goertzel coefficient 2cos(2πf/fs) for each grid frequency f.
            coeffs(g) = 2.0 * Math.Cos(2.0 * Math.PI * (LowHz + g) / SampleRate)
        Next
        'Hann window
        Dim window As Double() = New Double(winLen - 1) {}
        For i As Integer = 0 To winLen - 1
            window(i) = 0.5 - 0.5 * Math.Cos(2.0 * Math.PI * i / (winLen - 1))
        Next
        Dim points As New List(Of PitchPoint)
        Dim windowed As Double() = New Double(winLen - 1) {}
        Dim power As Double() = New Double(grid - 1) {}
        Dim sorted As Double() = New Double(grid - 1) {}
        Dim pos As Integer = 0
        ' Only full windows are analysed, so audio shorter than 2000 samples yields an empty list.
        While pos + winLen <= pcm.Length
            For i As Integer = 0 To winLen - 1
                windowed(i) = pcm(pos + i) * window(i)
            Next
            'Raw power at each grid frequency
            Dim peak As Double = -1.0
            Dim peakGi As Integer = 0
            For gi As Integer = 0 To grid - 1
                Dim c As Double = coeffs(gi)
                Dim q0 As Double = 0.0, q1 As Double = 0.0, q2 As Double = 0.0
                For i As Integer = 0 To winLen - 1
                    ' Goertzel recursion over the windowed samples, keeping the last two states.
                    q0 = windowed(i) + c * q1 - q2
                    q2 = q1
                    q1 = q0
                Next
                ' Squared magnitude at this frequency, computed from the final two states.
                Dim pw As Double = q1 * q1 + q2 * q2 - c * q1 * q2
                power(gi) = pw
                ' A strict comparison keeps the lowest frequency when two powers tie.
                If pw > peak Then
                    peak = pw
                    peakGi = gi
                End If
            Next
            'Tonal strength: noise floor is the median power of the spectrum
            Array.Copy(power, sorted, grid)
            Array.Sort(sorted)
            ' With 101 sorted values, index 50 is the median.
            Dim floorPower As Double = sorted(grid \ 2)
            ' Time is the window centre, so the first frame of a chunk starting at 340 s is
            ' stamped 340.125 s.
            points.Add(New PitchPoint() With {
                .Time = startSeconds + (pos + winLen / 2.0) / SampleRate,
                .Hz = LowHz + peakGi,
                .Tonal = 10.0 * Math.Log10(Math.Max(peak, 1.0) / (floorPower + 1.0))})
            pos += hop
        End While
        Return points
    End Function

    'Splits the tone into runs of a steady engine note
    Private Shared Function FindRuns(ByVal points As List(Of PitchPoint)) As List(Of Run)
        Dim runs As New List(Of Run)
        Dim current As Run = Nothing
        Dim misses As Integer = 0
        For Each p As PitchPoint In points
            If current Is Nothing Then
                If p.Tonal >= RunStartDb Then
                    current = New Run()
                    current.Points.Add(p)
                    misses = 0
                End If
                Continue For
            End If
            ' Drift is measured against the last accepted point, not the last frame, so rejected
            ' frames do not shift the reference pitch.
            Dim last As PitchPoint = current.Points(current.Points.Count - 1)
            'tolerate frequency drift and brief masking
            If p.Tonal >= RunKeepDb AndAlso Math.Abs(p.Hz - last.Hz) <= MaxStepHz Then
                current.Points.Add(p)
                misses = 0
            Else
                misses += 1
                If misses > MaxMisses Then
                    ' A closed run is kept only if it spans at least 3 s; rejected frames never
                    ' join the run.
                    If current.Length >= MinRunSeconds Then runs.Add(current)
                    current = Nothing
                    misses = 0
                End If
            End If
        Next
        ' Handles a run still open when the points run out.
        If current IsNot Nothing AndAlso current.Length >= MinRunSeconds Then runs.Add(current)
        Return runs
    End Function

    ''' <summary>
    ''' Every Run is created with its first point already added, so EndTime and Length always have a
    ''' point to read.
    ''' </summary>
    Private Class Run
        Public Points As New List(Of PitchPoint)
        Public ReadOnly Property EndTime As Double
            Get
                Return Points(Points.Count - 1).Time
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Points(Points.Count - 1).Time - Points(0).Time
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Offset maps log time to video time (video = log + offset); RivalLoss is the best loss more
    ''' than 1 s away from Offset, and BestMatch fills in StopSession.
    ''' </summary>
    Private Class Fit
        Public Offset As Double
        Public Loss As Double
        Public Matched As Integer
        Public StopSession As Double
        Public RivalLoss As Double
    End Class

    'Interpolates the revolution log; NaN outside the recorded range
    Private Shared Function RpmAt(ByVal t As Double(), ByVal r As Double(), ByVal time As Double) As Double
        ' Requires t to be non-empty and sorted ascending, as BinarySearch needs.
        If time < t(0) OrElse time > t(t.Length - 1) Then Return Double.NaN
        Dim i As Integer = Array.BinarySearch(t, time)
        If i >= 0 Then Return r(i)
        ' Not i is the index of the first larger time, so subtracting one gives the left
        ' neighbour; with t = {0, 1, 2} and time 1.5, i becomes 1 and f becomes 0.5.
        i = (Not i) - 1
        If i < 0 Then Return r(0)
        If i >= t.Length - 1 Then Return r(t.Length - 1)
        Dim f As Double = (time - t(i)) / (t(i + 1) - t(i))
        Return r(i) + (r(i + 1) - r(i)) * f
    End Function

    'Searches alignment for each tone run/stop pair and returns the best match
    Private Shared Function BestMatch(ByVal points As List(Of PitchPoint), ByVal stops As List(Of Double),
                                      ByVal rpmT As Double(), ByVal rpmV As Double()) As EngineSyncResult
        Dim best As Fit = Nothing
        Dim bestRatio As Double = 1.0
        Dim candidates As New List(Of Fit)
        For Each candidateRun As Run In FindRuns(points)
            ' Only the last 10 s of the run is fitted, the part nearest the supposed stop.
            Dim pts As List(Of PitchPoint) = candidateRun.Points.Where(Function(p) p.Time >= candidateRun.EndTime - FitSeconds).ToList()
            If pts.Count < MinFitPoints Then Continue For
            For Each stopTime As Double In stops
                ' Assumes the run ends when the logged stop happens; for a run ending at 500 s and
                ' a stop at 320 s, offsets from 176 to 184 s are scanned.
                Dim centreOffset As Double = candidateRun.EndTime - stopTime
                For Each ratio As Double In Ratios
                    Dim found As Fit = ScanOffsets(pts, rpmT, rpmV, ratio, centreOffset - SearchSeconds, centreOffset + SearchSeconds)
                    If found Is Nothing Then Continue For
                    found.StopSession = stopTime
                    candidates.Add(found)
                    ' Half and double ratios carry a 25% penalty, so they win only with a loss at
                    ' least 20% below the fundamental's.
                    Dim bar As Double = found.Loss * If(ratio = 1.0, 1.0, 1.25)
                    If best Is Nothing OrElse bar < best.Loss * If(bestRatio = 1.0, 1.0, 1.25) Then
                        best = found
                        bestRatio = ratio
                    End If
                Next
            Next
        Next
        If best Is Nothing Then Return Nothing
        'The next-best alignment is measured away from the chosen one; if it is
        'nearly as close, the match is ambiguous
        Dim rivalLoss As Double = best.RivalLoss
        For Each other As Fit In candidates
            If other IsNot best AndAlso Math.Abs(other.Offset - best.Offset) > 1.0 Then
                rivalLoss = Math.Min(rivalLoss, other.Loss)
            End If
        Next
        ' Max keeps a near-perfect fit from dividing by zero; a best loss of 1.0 against a rival
        ' of 2.4 gives a margin of 2.4.
        Dim margin As Double = rivalLoss / Math.Max(best.Loss, 0.1)
        Dim conf As EngineSyncConfidence
        ' A fit that is neither High nor Medium returns Nothing, so FindAsync moves on to the next
        ' chunk.
        If best.Loss <= 1.5 AndAlso best.Matched >= 40 AndAlso margin >= 2.0 Then
            conf = EngineSyncConfidence.High
        ElseIf best.Loss <= 2.5 AndAlso best.Matched >= MinFitPoints AndAlso margin >= 1.3 Then
            conf = EngineSyncConfidence.Medium
        Else
            Return Nothing
        End If
        Return New EngineSyncResult() With {.OffsetSeconds = best.Offset,
                                            .Confidence = conf,
                                            .ErrorHz = best.Loss,
                                            .MatchedPoints = best.Matched,
                                            .SessionStopSeconds = best.StopSession,
                                            .VideoStopSeconds = best.StopSession + best.Offset}
    End Function

    'Finds the offset that best aligns the tone to the revolution log over the
    'search range and returns the best point with its sharpness metric
    Private Shared Function ScanOffsets(ByVal pts As List(Of PitchPoint), ByVal rpmT As Double(), ByVal rpmV As Double(),
                                        ByVal ratio As Double, ByVal lowOffset As Double, ByVal highOffset As Double) As Fit
        ' CInt rounds the step count, so an 8 s range gives 401 grid offsets.
        Dim grid As Integer = CInt((highOffset - lowOffset) / SearchStep) + 1
        Dim loss As Double() = New Double(grid - 1) {}
        Dim bestGi As Integer = -1
        Dim bestLoss As Double = Double.MaxValue
        For gi As Integer = 0 To grid - 1
            Dim offset As Double = lowOffset + gi * SearchStep
            Dim sum As Double = 0.0
            For Each p As PitchPoint In pts
                Dim r As Double = RpmAt(rpmT, rpmV, p.Time - offset)
                ' Revolutions per minute divided by 60 gives revolutions per second; 3000 rpm
                ' predicts 50 Hz at ratio 1, 25 Hz at 0.5 and 100 Hz at 2.
                Dim d As Double = If(Double.IsNaN(r), LossCapHz, Math.Min(LossCapHz, Math.Abs(p.Hz - ratio * r / 60.0)))
                sum += d * d
            Next
            ' Root mean square of the capped errors; callers pass at least MinFitPoints points.
            Dim l As Double = Math.Sqrt(sum / pts.Count)
            loss(gi) = l
            ' A strict comparison keeps the earliest offset on ties.
            If l < bestLoss Then
                bestLoss = l
                bestGi = gi
            End If
        Next
        If bestGi < 0 Then Return Nothing
        Dim bestOffset As Double = lowOffset + bestGi * SearchStep
        'The next-best alignment measured more than a second away from the chosen one
        Dim rivalLoss As Double = Double.MaxValue
        For ri As Integer = 0 To grid - 1
            ' If no grid offset lies more than 1 s from the best, the rival stays at
            ' Double.MaxValue.
            If Math.Abs(lowOffset + ri * SearchStep - bestOffset) > 1.0 Then rivalLoss = Math.Min(rivalLoss, loss(ri))
        Next
        'How many of the tones confirm the alignment (with some slack for noise)
        Dim matched As Integer = 0
        For Each p As PitchPoint In pts
            Dim r As Double = RpmAt(rpmT, rpmV, p.Time - bestOffset)
            ' Unlike the loss, matching counts only points whose log time is inside the log and
            ' within 3 Hz of the prediction.
            If Not Double.IsNaN(r) AndAlso Math.Abs(p.Hz - ratio * r / 60.0) <= MatchHz Then matched += 1
        Next
        Return New Fit() With {.Offset = bestOffset, .Loss = bestLoss, .Matched = matched, .RivalLoss = rivalLoss}
    End Function

    'Listens to the video's audio in chunks from the end backwards until a run
    'lines up with a stop in the revolution log or the search limit is reached
    Public Shared Async Function FindAsync(ByVal ffmpegPath As String, ByVal videoPath As String,
                                           ByVal videoSeconds As Double, ByVal rpmTimes As Double(), ByVal rpmValues As Double(),
                                           Optional ByVal progress As Action(Of String) = Nothing,
                                           Optional ByVal ct As CancellationToken = Nothing) As Task(Of EngineSyncResult)
        Dim stops As List(Of Double) = FindRpmStops(rpmTimes, rpmValues)
        ' With no stops there is nothing to align, and a video under 10 s cannot fill one fit
        ' window.
        If stops.Count = 0 OrElse videoSeconds < FitSeconds Then Return Nothing
        Dim searchLimit As Double = Math.Min(videoSeconds, MaxSearchSeconds)
        Dim chunk As Integer = 0
        While chunk * ChunkSeconds < searchLimit
            Dim pcm As Short()
            ct.ThrowIfCancellationRequested()
            ' Chunk k ends at videoSeconds − 240k and starts 260 s earlier, clamped at zero; for a
            ' 600 s video the chunks cover 340–600, 80–360 and 0–120.
            Dim listenFrom As Double = videoSeconds - chunk * ChunkSeconds
            Dim chunkStart As Double = Math.Max(0.0, listenFrom - ChunkSeconds - OverlapSeconds)
            ' Stops once fewer than 8 s remain before the video start.
            If listenFrom - chunkStart < 8.0 Then
                'too little audio is left before the start of the video
                Exit While
            End If
            If progress IsNot Nothing Then
                Dim minutesBack As Integer = CInt(Math.Ceiling((videoSeconds - chunkStart) / 60.0))
                progress.Invoke(If(chunk = 0, "Listening to the end of the video...",
                                   $"Not found yet. Listening further back ({minutesBack} minutes from the end)..."))
            End If
            pcm = Await ExtractAudioAsync(ffmpegPath, videoPath, chunkStart, listenFrom - chunkStart, ct)
            ' 64000 samples is 8 s at 8 kHz; a shorter result is skipped and the search continues
            ' further back.
            If pcm IsNot Nothing AndAlso pcm.Length > 64000 Then
                ' Pitch tracking is CPU-bound, so it runs on the thread pool instead of the
                ' caller's context.
                Dim points As List(Of PitchPoint) = Await Task.Run(Function() TrackPitch(pcm, chunkStart), ct)
                Dim sync As EngineSyncResult = BestMatch(points, stops, rpmTimes, rpmValues)
                If sync IsNot Nothing Then Return sync
            End If
            chunk += 1
        End While
        Return Nothing
    End Function

    '8-kHz mono 16-bit PCM; absolute time is the chunk start time plus the
    'audio time
    Private Shared Async Function ExtractAudioAsync(ByVal ffmpegPath As String, ByVal videoPath As String,
                                                    ByVal start As Double, ByVal length As Double,
                                                    ByVal ct As CancellationToken) As Task(Of Short())
        Dim info As New ProcessStartInfo() With {
            .FileName = ffmpegPath,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True}
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' Each item is quoted as its own argument. Invariant culture keeps a dot as the decimal
        ' separator.
        For Each a As String In New String() {"-hide_banner", "-loglevel", "error",
                                              "-ss", start.ToString("F3", inv), "-t", length.ToString("F3", inv),
                                              "-i", videoPath, "-vn", "-ac", "1", "-ar", SampleRate.ToString(inv),
                                              "-af", "highpass=f=15,lowpass=f=400",
                                              "-f", "s16le", "pipe:1"}
            info.Arguments &= OverlayExporter.Quote(a) & " "
        Next
        Using proc As Process = Process.Start(info)
            If proc Is Nothing Then Return Nothing
            ' Errors are swallowed because the process may exit between the check and the kill.
            Using ctReg = ct.Register(Sub()
                                          Try
                                              If Not proc.HasExited Then proc.Kill()
                                          Catch
                                          End Try
                                      End Sub)
                ' Standard error is drained without awaiting so that a full error pipe cannot
                ' stall ffmpeg.
                proc.StandardError.ReadToEndAsync()
                Using ms As New IO.MemoryStream()
                    ' Output is read to the end before waiting for exit, because ffmpeg cannot
                    ' exit while blocked on a full output pipe.
                    Await proc.StandardOutput.BaseStream.CopyToAsync(ms, 81920, ct)
                    Await proc.WaitForExitAsync(ct)
                    Dim bytes As Byte() = ms.ToArray()
                    ' An odd trailing byte is dropped, since each sample takes two bytes.
                    Dim count As Integer = bytes.Length \ 2
                    Dim pcm As Short() = New Short(count - 1) {}
                    Buffer.BlockCopy(bytes, 0, pcm, 0, count * 2)
                    Return pcm
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Time is in video seconds, Hz is a whole grid frequency, and Tonal is the peak-to-median
    ''' ratio in dB.
    ''' </summary>
    Friend Structure PitchPoint
        Public Time As Double
        Public Hz As Double
        Public Tonal As Double
    End Structure
End Class
