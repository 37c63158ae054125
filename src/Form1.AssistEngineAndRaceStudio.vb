' Part of Form1 that helps line a video up with session telemetry, reads the Race Studio window
' and starts exports. The engine-stop search and the Race Studio watcher each take the current
' assistVersion when they start, and drop any result that comes back after that number has
' changed, so a step the window has moved past never redraws it. The Race Studio watcher polls
' AssistReadRaceStudioAsync, which uses OCR on the channel panel and narrows later reads to the
' GPS rows stored in assistTrackedRows. ReadRegionAsync shares captureBlocked and
' lastImageFingerprint across calls, so hidden or unchanged screens are skipped.
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Threading
Imports LibVLCSharp.Shared

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns without doing anything unless session data is loaded, the player knows its length
    ''' and ffmpeg can be found; otherwise it turns the session's RPM trace into a suggested offset
    ''' and a note, then redraws the find-line step.
    ''' </summary>
    Private Async Sub AssistSuggestFromEngine()
        Dim data = assistData
        If data Is Nothing OrElse Not data.IsLoaded OrElse mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return
        Dim ffmpeg = OverlayExporter.FindFfmpeg()
        If ffmpeg Is Nothing Then Return

        ' Only one search runs at a time: an earlier one is cancelled, and the new token source is
        ' stored where CancelEngineFind can reach it.
        If assistEngineCts IsNot Nothing Then assistEngineCts.Cancel()
        Dim cts = New CancellationTokenSource()
        assistEngineCts = cts
        Dim version = BeginStep(AssistStep.FindLine, "Listening for the engine stopping...", False)
        assistWindow.SetBody("Looking through the end of the video's sound for the moment the " &
            "engine was switched off, and matching it to the engine stopping in the session's data. " &
            "This can take a little while on a long video.")
        assistWindow.SetBack(Sub() CancelEngineFind(version))

        ' Times and RPM values are built as two arrays of the same length, paired by index, before
        ' the search starts.
        Dim rpmTimes = data.Samples.Select(Function(s) s.Time).ToArray()
        Dim rpmValues = data.Samples.Select(Function(s) CDbl(s.RPM)).ToArray()
        Dim videoPath = currentVideoPath
        ' LibVLC reports length in milliseconds, so 125000 becomes 125.0 seconds here.
        Dim videoLength = mediaPlayer.Length / 1000.0
        Dim found As EngineSyncResult = Nothing
        Dim problem As String = Nothing
        Try
            ' Progress is passed through Me.Invoke so the checklist is only updated on the UI
            ' thread, whatever thread the search reports from.
            found = Await EngineStopSync.FindAsync(ffmpeg, videoPath, videoLength, rpmTimes, rpmValues,
                                                   Sub(progress) Me.Invoke(Sub() AssistSetEngineNote(version, progress)),
                                                   cts.Token)
        Catch ex As OperationCanceledException
            ' A cancelled search leaves the window alone, because whatever cancelled it (Back, or
            ' a newer search) has already taken over the display.
            Return
        Catch ex As Exception
            ' Other failures are kept as text for the warning note instead of being thrown out of
            ' this Async Sub.
            problem = ex.Message
        End Try

        If version <> assistVersion Then Return   ' this step moved on
        If found IsNot Nothing Then
            assistSuggestedOffset = found.OffsetSeconds
            ' Only High confidence counts as "a clear match"; every other level reads as "a fair
            ' match".
            Dim strength = If(found.Confidence = EngineSyncConfidence.High,
                              "a clear match", "a fair match")
            assistEngineNote = String.Format(
                "{0}  Engine stop found at {1} in the video ({2}). " &
                "Suggested offset {3:F2} s.",
                Tick, FormatClock(found.VideoStopSeconds), strength, found.OffsetSeconds)
            ' The existing sync is only mentioned when it is non-zero and was saved for this same
            ' session file, with paths compared ignoring case.
            If assistOldOffset <> 0 AndAlso String.Equals(assistOldSession, data.SourcePath,
                    StringComparison.OrdinalIgnoreCase) Then
                assistEngineNote &= String.Format(" The video's current sync is {0:F2} s.", assistOldOffset)
            End If
        Else
            ' The suggestion is cleared so a value from an earlier search is not offered after
            ' this one fails.
            assistSuggestedOffset = Nothing
            ' With no exception the search ran but matched nothing; with one, its message is shown
            ' instead.
            assistEngineNote = $"{Warn}  " & If(problem Is Nothing,
                "No engine stop could be matched. The video may end before the engine was " &
                "switched off, or the sound may be too noisy. Use the steps below instead.",
                "The sound couldn't be read: " & problem)
        End If
        assistJumpDone = False
        AssistShowFindLine()
    End Sub

    ' Back from the engine search: stops it and returns to finding the line.
    Private Sub CancelEngineFind(version As Integer)
        ' A Back press from an outdated step is ignored, so it can't cancel a newer search or
        ' redraw over another step.
        If version <> assistVersion Then Return
        assistEngineCts?.Cancel()
        AssistShowFindLine()
    End Sub

    ' Shows the engine search's progress while its step is still showing.
    Private Sub AssistSetEngineNote(version As Integer, progress As String)
        If version <> assistVersion Then Return
        assistWindow.SetChecks(progress)
    End Sub

    ' Keeps checking Race Studio's cursor position while this step is showing,
    ' and updates the checklist each time.
    Private Async Sub AssistWatchRaceStudio(v As Integer, useButton As Button)
        ' The version is checked again after the await, because the screen read takes time and the
        ' step may have changed meanwhile.
        Do While v = assistVersion
            Dim reading = Await AssistReadRaceStudioAsync()
            If v <> assistVersion Then Exit Do
            Dim checks As New List(Of String)
            Dim ready = False
            ' Nothing covers every reason the window couldn't be read: no OCR reader, window not
            ' found or minimised, empty channel panel, or a failed capture.
            If reading Is Nothing Then
                checks.Add($"{Waiting}  Waiting for Race Studio to be open (and not minimised)")
            Else
                checks.Add($"{Tick}  Race Studio is open")
                If Not reading.RowsSeen Then
                    checks.Add($"{Waiting}  Looking for GPS Latitude and GPS Longitude " &
                               "in Race Studio's channel list...")
                ElseIf Not reading.Found Then
                    ' A position read from latitude and longitude that is not marked Found was too
                    ' far from the session's path, so its distance is shown.
                    If reading.FromLatLon Then
                        checks.Add($"{Tick}  Found the cursor position " &
                                   $"in Race Studio:  {FormatPosition(reading.Lat, reading.Lon)}")
                        checks.Add($"{Cross}  That's {FormatDistance(reading.DistanceToPath)} " &
                                   "from where the vehicle went in this session. Is Race Studio " &
                                   "showing this track?")
                    Else
                        checks.Add($"{Waiting}  Looking for GPS Latitude and GPS Longitude " &
                                   "in Race Studio's channel list...")
                    End If
                Else
                    If reading.FromLatLon Then
                        checks.Add($"{Tick}  Found the cursor position " &
                                   $"in Race Studio:  {FormatPosition(reading.Lat, reading.Lon)}")
                    Else
                        checks.Add($"{Tick}  Found the cursor in Race Studio at session " &
                                   $"time {reading.SessionTime:F3} s (same session as this video)")
                    End If
                    checks.Add($"{Tick}  It's on this session's track")
                    ' The reading is only marked ready when the vehicle crosses a line at that
                    ' spot at least once.
                    Dim crossings = LineCrossings.Find(assistData, reading.Lat, reading.Lon)
                    If crossings.Count = 0 Then
                        checks.Add($"{Cross}  The vehicle never crosses a line there. " &
                                   "Click on the track itself, on the start/finish line.")
                    Else
                        checks.Add($"{Tick}  The vehicle crosses a line there " &
                                   $"{crossings.Count} time{If(crossings.Count = 1, "", "s")} in this session")
                        ready = True
                    End If
                End If
            End If
            ' assistReading holds a reading only after it passed every check, so "Use this
            ' position" always acts on a checked cursor.
            assistReading = If(ready, reading, Nothing)
            useButton.Enabled = ready
            If ready Then
                checks.Add(vbCrLf & "If the cursor is on the painted line, click ""Use this position"".")
            End If
            assistWindow.SetChecks(String.Join(vbCrLf, checks))
            ' The loop polls about three times a second until the step changes.
            Await Task.Delay(300)
        Loop
    End Sub

    ' Read the cursor out of Race Studio: its time readout and its GPS position.
    ' Returns Nothing if Race Studio isn't to be seen.
    Private Async Function AssistReadRaceStudioAsync() As Task(Of Rs3CursorReading)
        ' The reader is copied to a local so the background OCR task uses the same instance even
        ' if the field changes.
        Dim reader = ocrReader
        If reader Is Nothing OrElse Not raceStudio.FindNow() OrElse raceStudio.IsMinimized() Then Return Nothing
        ' Only the rows found last time are read, with some room round them; when
        ' none are known, the whole channel panel is read.
        Dim panel = raceStudio.ChannelPanelRegion()
        If panel.IsEmpty Then Return Nothing
        Dim area = panel
        ' Example: tracked rows at Y=200 with Height=40 give a capture from panel.Y+170 that is
        ' 100 px tall, which is a 30 px margin on each side, clipped to the panel by Intersect.
        If Not assistTrackedRows.IsEmpty Then
            area = New Rectangle(panel.X, panel.Y + assistTrackedRows.Y - 30, panel.Width,
                                 assistTrackedRows.Height + 60)
            area.Intersect(panel)
        End If
        Dim image As Bitmap = Nothing
        If Not raceStudio.TryCapture(area, image) Then Return Nothing
        Dim lines As List(Of OcrLine)
        Using image
            ' OCR runs off the UI thread; the Using block disposes the bitmap only after the await
            ' has finished with it.
            lines = Await Task.Run(Function() reader.ReadLines(image, OcrMode.Speed))
        End Using
        Dim result = LineCrossings.InterpretPanel(lines, assistData)
        If result.RowsSeen AndAlso result.FromLatLon Then
            ' Shift the found rows from screen-grab coordinates back to panel ones.
            Dim rows = result.RowsBounds
            ' InterpretPanel reports rows in capture coordinates; with a capture starting 170 px
            ' into the panel, rows at Y=30 become Y=200 in panel terms.
            rows.Offset(0, area.Y - panel.Y)
            assistTrackedRows = rows
        ElseIf Not assistTrackedRows.IsEmpty Then
            ' Couldn't find the GPS - read the channel panel in full again.
            assistTrackedRows = Rectangle.Empty
            ' This retry happens at most once: assistTrackedRows is now empty, so the ElseIf
            ' branch cannot run again in the nested call.
            Return Await AssistReadRaceStudioAsync()
        End If
        Return result
    End Function

    ' Ask where to save the chosen export, then run it.
    Private Async Sub OnExportChosen(choice As ExportChoice)
        ' Examples: an overlay export with tag "" is named "overlay", one with tag "1080" is named
        ' "overlay_1080", and a plain export with no tag is named "copy".
        Dim fileTag = choice.FileTag
        If choice.IncludeOverlay Then fileTag = "overlay" & If(fileTag = "", "", "_" & fileTag)
        If fileTag = "" Then fileTag = "copy"
        ' A fast copy keeps the source's extension in lower case; every other export is .mp4, as
        ' is a fast copy of a source without an extension.
        Dim ext = If(choice.FastCopy, IO.Path.GetExtension(currentVideoPath).ToLowerInvariant(), ".mp4")
        If ext = "" Then ext = ".mp4"
        Using sfd As New SaveFileDialog()
            sfd.Title = If(choice.IncludeOverlay, "Save video with overlay", "Save video")
            sfd.Filter = If(ext = ".mp4", "MP4 video|*.mp4", $"Video (*{ext})|*{ext}")
            sfd.FileName = IO.Path.GetFileNameWithoutExtension(currentVideoPath) & "_" & fileTag & ext
            sfd.InitialDirectory = IO.Path.GetDirectoryName(currentVideoPath)
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' Full paths are compared ignoring case, so a relative or differently cased name for
            ' the source video is still rejected.
            If String.Equals(IO.Path.GetFullPath(sfd.FileName), IO.Path.GetFullPath(currentVideoPath),
                    StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show("Choose a different name: the export can't replace the video it is made from.",
                                ExportTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim options As New OverlayExporter.Options With {
                .VideoPath = currentVideoPath,
                .OutputPath = sfd.FileName,
                .StartSeconds = choice.StartSeconds,
                .DurationSeconds = choice.DurationSeconds,
                .OutputWidth = choice.OutputWidth,
                .IncludeOverlay = choice.IncludeOverlay,
                .FastCopy = choice.FastCopy,
                .TrialMode = trialMode}
            ' Telemetry, offset, a clone of the current style and the custom position are only
            ' passed when the overlay is drawn.
            If choice.IncludeOverlay Then
                options.Data = telemetryData
                options.OffsetSeconds = videoOffsetSeconds
                options.Style = CurrentOverlayStyle().Clone()
                options.CustomX = telemetryOverlayFracX
                options.CustomY = telemetryOverlayFracY
            End If

            Await RunExportAsync(options)
        End Using
    End Sub

    ' Capture one region of Race Studio and read it. Returns Nothing if it can't
    ' be seen or hasn't changed since the last read.
    Private Async Function ReadRegionAsync(region As Rectangle, mode As OcrMode) As Task(Of OcrReading)
        Dim image As Bitmap = Nothing
        ' The status label is changed only on the first failed capture; captureBlocked stops it
        ' being set again on each later failure.
        If Not raceStudio.TryCapture(region, image) Then
            If Not captureBlocked Then
                captureBlocked = True
                SafeUpdateStatusLabel(lblStatus, "RS3 hidden", Color.Goldenrod, Color.Black)
            End If
            Return Nothing
        End If
        ' After the window has been hidden, the fingerprint is reset so the first frame seen again
        ' is read even if it matches the last one before hiding.
        If captureBlocked Then lastImageFingerprint = 0
        captureBlocked = False
        Using image
            ' Skip if the screen hasn't moved on (e.g. video paused). The fingerprint
            ' needs the image, so this is worked out before the recognition is sent
            ' off to another thread.
            Dim fingerprint = ScreenCapture.GetFingerprint(image)
            If fingerprint = lastImageFingerprint Then Return Nothing
            lastImageFingerprint = fingerprint
            Dim reader = ocrReader
            ' The bitmap stays alive until the background read finishes, because the Using block
            ' waits for the await.
            Return Await Task.Run(Function() reader.Read(image, region, mode))
        End Using
    End Function
End Class
