' Runs a step-by-step window that syncs the open video with a logged session. The user confirms
' the session, stops the video on a frame where the vehicle crosses the start/finish line, then
' gives the line's position by clicking a map, typing coordinates or reading the external
' program's cursor. The offset comes from the GPS crossing that matches that frame, and it is
' saved. Every step goes through BeginStep, and Form1's assist* fields carry state from one step
' to the next. The recording-time helpers set the video's likely start against the session's span,
' and the capture-region helpers keep the screen-reading rectangle lined up with the external
' window.
Imports System.IO
Imports LibVLCSharp.Shared
Imports LibVLCSharp.WinForms

Partial Public Class Form1
    Inherits Form

    ' ===== Sync assistant ======================================================
    '
    ' A companion window that walks a new user through the whole sync one step
    ' at a time, in plain language, instead of making them navigate the
    ' toolbar. The members below own the window and its state; the Assist*
    ' methods walk the steps.

#Region "Sync assistant"

#Region "Driving the window"
    ' Walking down it one step at a time.

    Private Function BeginStep(stepNow As AssistStep, title As String, Optional wide As Boolean = False) As Integer
        ' Each step bumps the version, puts the main window's topmost state
        ' back, shows the step and raises the assistant above the window.
        assistVersion += 1
        ' Undoes any topmost drop made for the external program's step whenever another step
        ' opens; that step calls DropTopMostForRaceStudio again after BeginStep, so it drops it
        ' anew.
        RestoreTopMost()
        ' The assistant follows the main window's TopMost, so a topmost main window cannot hide
        ' it.
        If assistWindow.TopMost <> TopMost Then assistWindow.TopMost = TopMost
        ReassertTopMost()
        assistWindow.ShowStep(stepNow, title, wide)
        RaiseAssistant()
        ' The returned version lets long-running work started by a step compare it with
        ' assistVersion later and tell whether the user has moved on.
        Return assistVersion
    End Function

    Private Sub mnuSyncAtLine_Click(sender As Object, e As EventArgs) Handles mnuSyncAtLine.Click
        ShowSyncAssistant()
    End Sub

    ''' <summary>
    ''' Passed to the assistant as ForwardKey; True means the key was used for the player, and False
    ''' leaves it to the assistant window.
    ''' </summary>
    Private Function AssistPlayerKey(keyData As Keys) As Boolean
        ' Lets the assistant drive the player: arrow keys step frame by frame
        ' (Left and Right) and second by second (Up and Down), Page Up and
        ' Page Down jump ten seconds, and space plays or pauses.
        Select Case keyData
            Case Keys.Space : TogglePlayPause()
            Case Keys.Right : StepVideoFrames(1)
            Case Keys.Left : StepVideoFrames(-1)
            Case Keys.Up : StepVideoSeconds(1)
            Case Keys.Down : StepVideoSeconds(-1)
            Case Keys.PageUp : StepVideoSeconds(10)
            Case Keys.PageDown : StepVideoSeconds(-10)
            Case Else : Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Needs both an open video and the session reader; otherwise a status message is shown and
    ''' nothing opens.
    ''' </summary>
    Private Sub ShowSyncAssistant()
        If String.IsNullOrEmpty(currentVideoPath) Then
            ShowVideoStatus("Open a video first", 2500)
            Return
        End If
        If Not XrkReader.IsAvailable Then
            ShowVideoStatus("The AiM session reader isn't available", 3000)
            Return
        End If
        ' Stops the live capture loop if it is running and sets the toolbar button back to its
        ' idle icon.
        If captureTimer.Enabled Then
            captureTimer.Stop()
            btnToggleSync.Image = LoadIcon("sync.png")
        End If
        ' Keeps the offset and session file as they were before the assistant changes either of
        ' them.
        assistOldOffset = videoOffsetSeconds
        assistOldSession = SettingsStore.LoadVideoSettings(currentVideoPath).SessionFilePath
        ' Clears all per-run state, so reopening the assistant starts again from the session step;
        ' crossing index 0 means the first crossing.
        assistJumpDone = False
        assistRemarkLine = False
        assistCrossingIndex = 0
        assistData = Nothing
        assistCrossings = Nothing
        assistSuggestedOffset = Nothing
        assistEngineNote = ""
        ' An existing window is reused, and only a new one gets the CancelRequested handler, so
        ' the handler is never attached twice.
        Dim isNew As Boolean = assistWindow Is Nothing OrElse assistWindow.IsDisposed
        If isNew Then
            assistWindow = New frmSyncAssistant() With {
                .ForwardKey = AddressOf AssistPlayerKey,
                .VideoArea = Function() videoView.RectangleToScreen(videoView.ClientRectangle)}
            AddHandler assistWindow.CancelRequested, AddressOf CloseSyncAssistant
        End If
        ' The first step is filled in before Show, so the window never appears empty.
        AssistShowSession()
        If isNew Then
            assistWindow.Show(Me)
        Else
            assistWindow.Activate()
        End If
        RaiseAssistant()
    End Sub

    ''' <summary>
    ''' Bumps the version so pending step work sees a change, cancels any engine search, and clears
    ''' the field before CloseForGood, so code that runs during the close finds no assistant.
    ''' </summary>
    Private Sub CloseSyncAssistant()
        If assistWindow IsNot Nothing Then
            assistVersion += 1
            If assistEngineCts IsNot Nothing Then assistEngineCts.Cancel()
            RestoreTopMost()
            Dim window As frmSyncAssistant = assistWindow
            assistWindow = Nothing
            If Not window.IsDisposed Then window.CloseForGood()
            ReassertTopMost()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless the main window is topmost and has a handle; it then re-applies the
    ''' topmost position to the main window and the telemetry overlay, and raises the assistant last
    ''' so it stays above both.
    ''' </summary>
    Private Sub ReassertTopMost()
        If TopMost AndAlso IsHandleCreated Then
            SetWindowPos(Handle, New IntPtr(-1), 0, 0, 0, 0, 19UI)
            If telemetryOverlay IsNot Nothing AndAlso Not telemetryOverlay.IsDisposed AndAlso telemetryOverlay.IsHandleCreated Then
                SetWindowPos(telemetryOverlay.Handle, New IntPtr(-1), 0, 0, 0, 0, 19UI)
            End If
            RaiseAssistant()
        End If
    End Sub

    Private Sub RaiseAssistant()
        If assistWindow IsNot Nothing AndAlso Not assistWindow.IsDisposed AndAlso assistWindow.IsHandleCreated Then
            ' The insert-after handle follows the assistant's own TopMost state, so raising it
            ' does not change whether it is topmost.
            Dim insertAfter As IntPtr = If(assistWindow.TopMost, New IntPtr(-1), IntPtr.Zero)
            SetWindowPos(assistWindow.Handle, insertAfter, 0, 0, 0, 0, 19UI)
        End If
    End Sub

    ''' <summary>
    ''' Turns the main window's topmost off so the external program can come to the front, and
    ''' records that in assistRestoreTopMost for RestoreTopMost. The assistant itself becomes
    ''' topmost so it stays visible. assistWindow must exist.
    ''' </summary>
    Private Sub DropTopMostForRaceStudio()
        If TopMost Then
            assistRestoreTopMost = True
            ToggleTopMostState()
        End If
        assistWindow.TopMost = True
    End Sub

    ''' <summary>
    ''' One-shot: the flag is cleared first. The assistant gives up TopMost before the main window
    ''' toggles back, and the toggle happens only if TopMost is still off.
    ''' </summary>
    Private Sub RestoreTopMost()
        If assistRestoreTopMost Then
            assistRestoreTopMost = False
            If assistWindow IsNot Nothing AndAlso Not assistWindow.IsDisposed Then
                assistWindow.TopMost = False
            End If
            If Not TopMost Then ToggleTopMostState()
        End If
    End Sub

    ''' <summary>
    ''' Overlap test between the video's span and the session's span, widened by RecordingSlack at
    ''' both ends. An unknown session start (MinValue) never counts, and negative lengths or
    ''' durations count as zero.
    ''' </summary>
    Private Function RanDuringVideo(session As SessionInfo, vStart As DateTime) As Boolean
        If session.StartTime = DateTime.MinValue Then Return False
        Dim vEnd As DateTime = vStart.AddMilliseconds(Math.Max(0L, mediaPlayer.Length))
        Dim sEnd As DateTime = session.StartTime.AddSeconds(Math.Max(0.0, session.DurationSeconds))
        Return vStart <= sEnd + RecordingSlack AndAlso Not vEnd < session.StartTime - RecordingSlack
    End Function

    ''' <summary>
    ''' Builds the check line for the session step: a tick when the times overlap, a tick with a
    ''' time-zone note when a listed minute shift makes them overlap, and a warning otherwise. An
    ''' empty string means there is nothing to compare.
    ''' </summary>
    Private Function RecordingTimeCheck(session As SessionInfo) As String
        Dim starts As List(Of DateTime) = VideoRecordedStarts()
        If starts.Count = 0 OrElse session.StartTime = DateTime.MinValue Then Return ""
        ' Prefers the first candidate start that overlaps the session. FirstOrDefault gives
        ' MinValue when none does, and the likeliest candidate is used instead.
        Dim vStart As DateTime = starts.FirstOrDefault(Function(t) RanDuringVideo(session, t))
        If vStart = DateTime.MinValue Then vStart = starts(0)
        Dim sStart As DateTime = session.StartTime
        Dim sEnd As DateTime = sStart.AddSeconds(Math.Max(0.0, session.DurationSeconds))
        ' The day is shown only when the session falls on a different date from the video.
        Dim ran As String = If(sStart.Date = vStart.Date,
            String.Format("{0:h:mm}-{1:h:mm tt}", sStart, sEnd),
            String.Format("{0:ddd d MMM h:mm}-{1:h:mm tt}", sStart, sEnd))
        Dim vEnd As DateTime = vStart.AddMilliseconds(Math.Max(0L, mediaPlayer.Length))
        ' Shifts are tried only when the raw times don't overlap, and the first shift that fits is
        ' reported as whole minutes either way.
        If Not RanDuringVideo(session, vStart) Then
            For Each shift As Integer In TimeZoneShifts
                If RanDuringVideo(session, vStart.AddMinutes(shift)) Then
                    Return String.Format("{0}  The video was recorded at {1:h:mm tt} by this computer's clock, and this session ran {2}: ", Tick, vStart, ran) &
                        String.Format("{0} min apart. That's normal when the track (or the logger or camera clock) is on a different time zone.", Math.Abs(shift))
                End If
            Next
        End If
        If RanDuringVideo(session, vStart) Then
            ' Overlapping only because of the slack: for a video from 9:50 to 9:58 and a session
            ' from 10:00, the gap is 2 min "before". CInt rounds, and a gap under half a minute
            ' still shows as 1.
            If vStart > sEnd OrElse vEnd < sStart Then
                Dim gap As TimeSpan = If(vEnd < sStart, sStart - vEnd, vStart - sEnd)
                Return String.Format("{0}  The video was recorded {1:h:mm}-{2:h:mm tt}, {3} min ", Tick, vStart, vEnd, Math.Max(1, CInt(gap.TotalMinutes))) &
                    String.Format("{0} this session ({1}). Camera and logger clocks often differ by a few minutes.", If(vEnd < sStart, "before", "after"), ran)
            End If
        End If
        If RanDuringVideo(session, vStart) Then
            Return String.Format("{0}  The video was recorded at {1:h:mm tt}, while this session was running ({2}).", Tick, vStart, ran)
        Else
            Return String.Format("{0}  The video was recorded {1:ddd d MMM 'at' h:mm tt}, but this session ran {2}. ", Warn, vStart, ran) &
                "Make sure it's the right one (camera clocks can be wrong)."
        End If
    End Function

    ''' <summary>
    ''' The likeliest recording start, or Nothing when no source gives one.
    ''' </summary>
    Private Function VideoRecordedStart() As DateTime?
        Dim starts As List(Of DateTime) = VideoRecordedStarts()
        If starts.Count <= 0 Then Return Nothing
        Return starts(0)
    End Function

    ' Starts reading the current video's embedded recording time, once per video, and waits for
    ' it. A failed read leaves no time.
    Private Async Function EmbeddedTimeAsync() As Task
        ' The read is started once per video path; a new path replaces the cached task. Awaiting a
        ' faulted task is swallowed, so callers only see that no time arrived.
        If String.IsNullOrEmpty(currentVideoPath) Then Return
        If embeddedTimeTask Is Nothing OrElse embeddedTimePath <> currentVideoPath Then
            Dim path = currentVideoPath
            embeddedTimePath = path
            embeddedTimeTask = Task.Run(Function() OverlayExporter.EmbeddedCreationTime(path))
        End If
        Try
            Await embeddedTimeTask
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Gathers every clue to the recording start: the saved setting, the embedded time (used only
    ''' if that read already finished for this path, without waiting), the file's write time and the
    ''' video length. RecordingTime.Likeliest ranks them, and the ranked order is kept. A source
    ''' that throws contributes Nothing.
    ''' </summary>
    Private Function VideoRecordedStarts() As List(Of DateTime)
        If String.IsNullOrEmpty(currentVideoPath) Then Return New List(Of DateTime)()
        Dim saved As DateTime? = Nothing
        Try
            saved = SettingsStore.LoadVideoSettings(currentVideoPath).RecordingStart
        Catch
        End Try
        Dim embedded As DateTime? = Nothing
        If embeddedTimeTask IsNot Nothing AndAlso embeddedTimePath = currentVideoPath AndAlso embeddedTimeTask.Status = TaskStatus.RanToCompletion Then
            embedded = embeddedTimeTask.Result
        End If
        Dim modified As DateTime? = Nothing
        Try
            modified = File.GetLastWriteTime(currentVideoPath)
        Catch
        End Try
        ' The player reports milliseconds; 0 means the length isn't known yet.
        Dim lengthSeconds As Double = If(mediaPlayer IsNot Nothing AndAlso mediaPlayer.Length > 0, mediaPlayer.Length / 1000, 0.0)
        Dim readings As List(Of RecordingTime.Reading) = RecordingTime.Likeliest(saved, embedded, currentVideoPath, modified, lengthSeconds)
        Return readings.Select(Function(r) r.Time).ToList()
    End Function

    ''' <summary>
    ''' Pauses and records the current frame time as the crossing moment. A line already saved for
    ''' this track is used straight away unless the user asked to mark it again.
    ''' </summary>
    Private Sub AssistAtLine()
        If mediaPlayer.IsPlaying Then TogglePlayPause()
        assistVideoSeconds = mediaPlayer.Time / 1000
        Dim saved As StartFinishPoint = StartFinishStore.FindFor(assistData)
        If saved IsNot Nothing AndAlso Not assistRemarkLine Then
            AssistSyncTo(saved, False)
            Return
        End If
        AssistShowLinePosition()
    End Sub

    Private Sub AssistConfirmSession(session As SessionInfo)
        BeginStep(AssistStep.Session, "Is this the session the video is from?")
        assistWindow.SetBody(DescribeSession(session))
        assistWindow.SetChecks(RecordingTimeCheck(session))
        assistWindow.AddOption("Choose another session...", AddressOf AssistPickSession)
        assistWindow.SetNext("Yes, use it", Sub() AssistUseSession(session))
    End Sub

    Private Sub AssistShowFindLine()
        BeginStep(AssistStep.FindLine, "Find the start/finish line in the video")
        assistWindow.SetBody("Play the video (space) to a moment the vehicle crosses the start/finish line, then step to the " &
            "exact frame: Left and Right step a frame, Up and Down a second, Page Up and Page Down ten seconds." &
            vbCrLf & vbCrLf & "Any lap will do. With that frame showing, click Next.")
        assistWindow.SetChecks(assistEngineNote)
        ' A suggested offset moves the video once, to the first of AiM's lap starts that falls
        ' inside it, and that crossing becomes the one the sync uses.
        If assistSuggestedOffset.HasValue AndAlso Not assistJumpDone Then
            assistJumpDone = True
            ' Starts at the second lap start. With LapStarts {0, 95.2, 187.0} and an offset of 30,
            ' k = 1 gives 125.2 s. Inside a 10-minute video that picks crossing index 0 and seeks
            ' there.
            For k = 1 To assistData.LapStarts.Count - 1
                Dim at As Double = assistData.LapStarts(k) + assistSuggestedOffset.Value
                ' Length is in milliseconds, so the candidate time in seconds is scaled before
                ' comparing.
                If at >= 0 AndAlso at * 1000 <= mediaPlayer.Length Then
                    assistCrossingIndex = k - 1
                    SeekVideoToSeconds(at)
                    assistWindow.SetChecks(assistEngineNote & vbCrLf & "The video is now at the suggested crossing. Check the frame and step to the line if need be.")
                    Exit For
                End If
            Next
        End If
        ' Offered once: after a search its note stands in its place.
        If assistEngineNote = "" AndAlso OverlayExporter.FindFfmpeg() IsNot Nothing Then
            assistWindow.AddOption("Suggest it from when the engine stopped", AddressOf AssistSuggestFromEngine)
        End If
        assistWindow.SetBack(AddressOf AssistShowSession)
        assistWindow.SetNext("Next", AddressOf AssistAtLine)
    End Sub

    Private Sub AssistShowLinePosition()
        ' Without satellite tiles the map step is skipped in favour of reading the external
        ' program's cursor.
        If Not SatelliteTiles.AnyAvailable Then
            AssistShowRaceStudioMethod()
            Return
        End If
        BeginStep(AssistStep.LinePosition, "Mark the start/finish line on the map", True)
        assistWindow.SetBody(String.Format("Click on the painted start/finish line where the vehicle crosses it. You only need to do this once for {0}.", TrackName()))
        ' The page starts with the saved point for this track, if there is one.
        Dim page As New StartFinishMapPage(assistData, StartFinishStore.FindFor(assistData))
        ' Next starts disabled, and the lambda reads the page's selection only when it is clicked.
        Dim nextButton As Button = assistWindow.SetNext("Use this line", Sub() AssistSaveAndSync(page.SelectedLat, page.SelectedLon), False)
        ' Hooked before the page is laid out, since a saved line is checked when the map first
        ' gets its size.
        AddHandler page.SelectionChanged, Sub() nextButton.Enabled = page.IsValid
        assistWindow.SetContent(page, True)
        assistWindow.AddOption("Use Race Studio's cursor instead", AddressOf AssistShowRaceStudioMethod)
        assistWindow.AddOption("Type the position in instead", AddressOf AssistShowTypeIn)
        assistWindow.SetBack(AddressOf AssistShowFindLine)
    End Sub

    Private Sub AssistShowTypeIn()
        BeginStep(AssistStep.LinePosition, "Type in the start/finish line's position")
        assistWindow.SetBody(String.Format("Type or paste the latitude and longitude of the start/finish line at {0}, ", TrackName()) &
            "for example 51.5072861, -0.1275861 or 51.5072861° N 0.1275861° W.")
        Dim field As New TextBox()
        frmSyncAssistant.StyleField(field)
        assistWindow.SetContent(field)
        assistWindow.SetBack(AddressOf AssistShowLinePosition)
        assistWindow.SetNext("Use this position",
            Sub()
                Dim lat, lon As Double
                ' Unreadable text keeps the step open with a message and saves nothing.
                If Not LineCrossings.TryParseTyped(field.Text, lat, lon) Then
                    assistWindow.SetChecks(Cross & "  TalvaLin can't read that as a position. Type the latitude, then the longitude, in degrees.")
                Else
                    AssistSaveAndSync(lat, lon)
                End If
            End Sub)
        field.Select()
    End Sub

    Private Sub AssistShowDone(justSaved As Boolean)
        ' Past the last step, so every badge shows done.
        BeginStep(CType(3, AssistStep), "The video is in sync")
        ' Clamps the chosen index to the crossings found: index 5 with 3 crossings uses the 3rd.
        Dim used As Integer = Math.Min(assistCrossingIndex, assistCrossings.Count - 1)
        assistWindow.SetBody(If(justSaved, String.Format("The start/finish line for {0} is saved, so other videos there sync at once.", TrackName()),
                String.Format("TalvaLin used the start/finish line saved for {0}.", TrackName())) & vbCrLf & vbCrLf &
            String.Format("The video's offset is now {0:F2} s: the frame at {1} is the vehicle's {2} of {3} crossings of the line, at {4} in the session.",
                videoOffsetSeconds, FormatClock(assistVideoSeconds), Ordinal(used + 1), assistCrossings.Count, FormatClock(assistCrossings(used).Time)))
        assistWindow.SetChecks(CompareWithAimLine(assistData, assistCrossings))
        If assistCrossings.Count > 1 Then
            ' Offers the next crossing, wrapping round, so repeated clicks cycle through all of
            ' them: with 3 crossings and the 3rd in use, it offers the 1st.
            Dim other As Integer = (used + 1) Mod assistCrossings.Count
            assistWindow.AddOption(String.Format("It was the {0} crossing", Ordinal(other + 1)),
                Sub()
                    assistCrossingIndex = other
                    ApplyAssistSync(other)
                    AssistShowDone(False)
                End Sub)
        End If
        assistWindow.AddOption("Mark the line again",
            Sub()
                ' The flag makes AssistAtLine skip the saved line if the user goes back and
                ' reaches it again.
                assistRemarkLine = True
                AssistShowLinePosition()
            End Sub)
        ' Cancel is hidden here because the new offset is already saved.
        assistWindow.HideCancel()
        assistWindow.SetNext("Done", AddressOf CloseSyncAssistant)
    End Sub

    Private Function TrackName() As String
        If assistData IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(assistData.Track) Then
            Return assistData.Track
        End If
        Return "this track"
    End Function

    Private Sub AssistShowRaceStudioMethod()
        ' The version goes to the watcher together with the Next button, which stays disabled
        ' until a position is read.
        Dim version As Integer = BeginStep(AssistStep.LinePosition, "Mark the start/finish line in Race Studio")
        assistWindow.SetBody(String.Format("You only need to do this once for {0}.", TrackName()) &
            vbCrLf & "   1.  In Race Studio, open the Track Map tab and zoom in on the start/finish line." &
            vbCrLf & "   2.  Click on the painted line where vehicles cross it, so Race Studio's cursor moves there." &
            vbCrLf & "   3.  Make sure GPS Latitude and GPS Longitude can be seen in the channel list on the left (scroll the list if you need to)." &
            vbCrLf & vbCrLf & "TalvaLin is watching Race Studio and ticks these off as it sees them:")
        assistWindow.SetChecks(String.Format("{0}  Looking for Race Studio...", Waiting))
        If SatelliteTiles.AnyAvailable Then
            assistWindow.AddOption("Mark it on the satellite map instead", AddressOf AssistShowLinePosition)
        End If
        assistWindow.AddOption("Type the position in instead", AddressOf AssistShowTypeIn)
        ' Back returns to the map when tiles exist, otherwise to the find-line step.
        assistWindow.SetBack(If(SatelliteTiles.AnyAvailable, New Action(AddressOf AssistShowLinePosition), New Action(AddressOf AssistShowFindLine)))
        Dim nextButton As Button = assistWindow.SetNext("Use this position", AddressOf AssistUseRaceStudioPosition, False)
        ' Must follow BeginStep, which would otherwise restore the topmost state this just
        ' dropped.
        DropTopMostForRaceStudio()
        ' Clears the previous reading and tracked rows, so the watcher starts from nothing.
        assistReading = Nothing
        assistTrackedRows = Rectangle.Empty
        AssistWatchRaceStudio(version, nextButton)
    End Sub

    Private Sub AssistUseRaceStudioPosition()
        ' A local copy, so the reading checked is the one used; a click without a found reading
        ' does nothing.
        Dim reading As Rs3CursorReading = assistReading
        If reading IsNot Nothing AndAlso reading.Found Then
            AssistSaveAndSync(reading.Lat, reading.Lon)
        End If
    End Sub

    Private Sub AssistSaveAndSync(lat As Double, lon As Double)
        ' The heading is worked out from the session's track near the chosen point; a missing
        ' track name is stored as an empty string.
        Dim point As New StartFinishPoint() With {
            .Track = If(assistData.Track, ""),
            .Lat = lat,
            .Lon = lon,
            .Heading = LineCrossings.HeadingAt(assistData, lat, lon),
            .SavedAt = DateTime.Now}
        Try
            StartFinishStore.Save(point)
        Catch ex As Exception
            ' A store that can't be read or written is left as it was, and the step stays open.
            assistWindow.SetChecks(Cross & "  TalvaLin couldn't save the start/finish line: " & ex.Message)
            Return
        End Try
        AssistSyncTo(point, True)
    End Sub

    Private Sub AssistSyncTo(point As StartFinishPoint, Optional justSaved As Boolean = False)
        ' Crossings come from the session's GPS track against the given point; none means the line
        ' is in the wrong place or the session never passes it.
        assistCrossings = LineCrossings.Find(assistData, point.Lat, point.Lon)
        If assistCrossings.Count = 0 Then
            BeginStep(AssistStep.LinePosition, "The vehicle never crosses the saved start/finish line")
            assistWindow.SetBody(String.Format("TalvaLin has a start/finish line saved for {0}, but the vehicle never crosses it in this session. ", TrackName()) &
                "If the line is in the wrong place, mark it again.")
            assistWindow.SetBack(AddressOf AssistShowFindLine)
            assistWindow.SetNext("Mark it again", AddressOf AssistShowLinePosition, True)
            Return
        End If
        ' A crossing index larger than the crossings found is clamped to the last one.
        ApplyAssistSync(Math.Min(assistCrossingIndex, assistCrossings.Count - 1))
        AssistShowDone(justSaved)
    End Sub

    Private Sub ApplyAssistSync(crossingIndex As Integer)
        ' The offset is the frame's video time minus the crossing's session time. For a frame at
        ' 125.40 s and a crossing at 95.20 s it is 30.20 s, so session time t shows at video time
        ' t + 30.20. It is saved for this video, then lap ticks and the overlay are redrawn.
        videoOffsetSeconds = assistVideoSeconds - assistCrossings(crossingIndex).Time
        SettingsStore.SaveSyncOffset(currentVideoPath, videoOffsetSeconds)
        UpdateLapTicks()
        UpdateTelemetryOverlay(Nothing)
    End Sub

    ''' <summary>
    ''' Pairs each GPS crossing with the nearest logged lap start, skipping the first, and keeps
    ''' only pairs under 5 s apart. The median difference times mean speed (divided by 3.6, which
    ''' reads Speed as km/h) gives metres. For example, 0.12 s at 120 km/h is about 4 m "after". An
    ''' even count takes the upper middle value.
    ''' </summary>
    Private Shared Function CompareWithAimLine(data As TelemetryData, crossings As List(Of LineCrossing)) As String
        If data Is Nothing OrElse data.LapStarts Is Nothing OrElse data.LapStarts.Count < 2 OrElse crossings Is Nothing Then Return ""
        Dim differences As New List(Of Double)()
        Dim speeds As New List(Of Double)()
        For Each crossing As LineCrossing In crossings
            Dim nearest As Double = data.LapStarts.Skip(1).OrderBy(Function(t) Math.Abs(t - crossing.Time)).First()
            If Math.Abs(nearest - crossing.Time) < 5 Then
                differences.Add(nearest - crossing.Time)
                speeds.Add(crossing.Speed)
            End If
        Next
        If differences.Count = 0 Then Return ""
        differences.Sort()
        Dim median As Double = differences(differences.Count \ 2)
        Dim metres As Double = Math.Abs(median) * speeds.Average() / 3.6
        If metres < 1 Then
            Return "AiM's own lap line is in the same place."
        End If
        Return String.Format("AiM's own lap line is about {0:F0} m {1} the real one ({2:F2} s).", metres, If(median > 0, "after", "before"), Math.Abs(median))
    End Function

    ''' <summary>
    ''' Seven decimals with hemisphere letters; zero counts as N or E.
    ''' </summary>
    Private Shared Function FormatPosition(lat As Double, lon As Double) As String
        Return String.Format("{0:F7}", Math.Abs(lat)) & "°" & If(lat < 0, " S", " N") & ", " &
            String.Format("{0:F7}", Math.Abs(lon)) & "°" & If(lon < 0, " W", " E")
    End Function

    ''' <summary>
    ''' For example, 1500 gives "1.5 km", and 999.6 rounds to "1000 m" because the km branch is
    ''' decided before rounding.
    ''' </summary>
    Private Shared Function FormatDistance(metres As Double) As String
        If metres >= 1000 Then
            Return String.Format("{0:F1} km", metres / 1000)
        End If
        Return String.Format("{0:F0} m", metres)
    End Function

    Private Shared Function Ordinal(n As Integer) As String
        ' 11 to 13 in the last two digits take "th", so 12 gives "12th", 21 gives "21st" and 112
        ' gives "112th".
        Dim suffix As String = If(n Mod 100 >= 11 AndAlso n Mod 100 <= 13, "th",
            If(n Mod 10 = 1, "st", If(n Mod 10 = 2, "nd", If(n Mod 10 = 3, "rd", "th"))))
        Return CStr(n) & suffix
    End Function

    ''' <summary>
    ''' Negative times show as zero. 75.5 gives "1:15.50" and 3725 gives "1:02:05.00".
    ''' </summary>
    Private Shared Function FormatClock(seconds As Double) As String
        Dim span As TimeSpan = TimeSpan.FromSeconds(Math.Max(0.0, seconds))
        If span.TotalHours >= 1 Then Return span.ToString("h\:mm\:ss\.ff")
        Return span.ToString("m\:ss\.ff")
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Clears the image fingerprint, the tracked region and the session filter, so the first tick
    ''' reads the region afresh.
    ''' </summary>
    Private Sub StartCaptureTimer()
        lastImageFingerprint = 0
        trackedRegion = Rectangle.Empty
        sessionFilter.Reset()
        captureTimer.Start()
    End Sub

    Private Function SearchModeFor(region As Rectangle) As OcrMode
        Return If(OcrReader.IsSearchRegion(region), OcrMode.Locate, OcrMode.Plain)
    End Function

    ''' <summary>
    ''' With no user region, the external program's channel panel is used, and a moved panel resets
    ''' tracking. A user region is fixed while the program isn't running. While it runs, the region
    ''' is kept relative to the program's window.
    ''' </summary>
    Private Function CurrentCaptureRegion() As Rectangle
        If captureRegion = Rectangle.Empty Then
            Dim panel As Rectangle = raceStudio.ChannelPanelRegion()
            If panel <> autoCaptureRegion Then
                autoCaptureRegion = panel
                trackedRegion = Rectangle.Empty
                lastImageFingerprint = 0
            End If
            Return panel
        ElseIf Not raceStudio.IsRunning() Then
            Return captureRegion
        Else
            Dim bounds As Rectangle = raceStudio.GetBounds()
            If bounds.IsEmpty Then Return captureRegion
            If captureRegionRel = Rectangle.Empty Then
                ' The relative offset is taken once from the first known bounds and saved. A
                ' region at (500,300) with the window at (400,200) gives (100,100), and after the
                ' window moves to (450,220) the region becomes (550,320).
                captureRegionRel = New Rectangle(captureRegion.X - bounds.X, captureRegion.Y - bounds.Y, captureRegion.Width, captureRegion.Height)
                SettingsStore.SaveCaptureRegion(captureRegion, captureRegionRel)
            End If
            Dim region As New Rectangle(bounds.X + captureRegionRel.X, bounds.Y + captureRegionRel.Y, captureRegionRel.Width, captureRegionRel.Height)
            ' A moved region resets tracking and the fingerprint, so the next capture isn't
            ' compared with the old spot.
            If region <> captureRegion Then
                captureRegion = region
                trackedRegion = Rectangle.Empty
                lastImageFingerprint = 0
            End If
            Return region
        End If
    End Function

End Class
