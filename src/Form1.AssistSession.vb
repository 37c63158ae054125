Imports System.IO

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Looks for a RaceStudio window that's running right now and reads the
    ''' session title off it, then finds the session that title names with
    ''' <see cref="FindActiveSessionAsync"/>. Nothing is saved or written; this
    ''' only reads what RaceStudio is already showing.
    ''' </summary>
    Private Async Function DetectRaceStudioSessionAsync() As Task(Of (SessionInfo, Rs3SessionTitle))
        If Not raceStudio.FindNow() Then Return (Nothing, Nothing)
        Dim title = Rs3SessionTitle.TryParse(raceStudio.GetTitle())
        If title Is Nothing Then Return (Nothing, Nothing)
        ' The title is returned alongside the session, which may be Nothing.
        Return (Await FindActiveSessionAsync(title), title)
    End Function

    ''' <summary>
    ''' Picks the reference lap that's compared against (in this session or
    ''' another one), saves the choice and works out the delta.
    ''' </summary>
    Private Async Function ChooseReferenceLapAsync(owner As Form) As Task
        If telemetryData Is Nothing OrElse Not telemetryData.IsLoaded Then
            MessageBox.Show(owner, "Open a video that is linked to a session first.",
                            "Reference lap", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim settings = SettingsStore.LoadVideoSettings(currentVideoPath)
        Dim saved As Boolean
        Using dlg As New frmReferenceLap(telemetryData, settings.ReferenceMode,
                                         settings.ReferenceSessionFile, settings.ReferenceLapNumber,
                                         referenceSessionData,
                                         Function(w As Form) PickSessionAsync(Nothing, w))
            ' This matches the owner's TopMost so the dialog can't open behind a topmost window.
            dlg.TopMost = owner.TopMost
            saved = dlg.ShowDialog(owner) = DialogResult.OK
            If saved Then
                settings.ReferenceMode = dlg.Mode
                settings.ReferenceLapNumber = dlg.LapNumber
                ' The other-session file is cleared for any other mode, so an old file isn't kept
                ' with a new choice.
                settings.ReferenceSessionFile = If(dlg.Mode = 2, dlg.OtherSessionFile, "")
                ' For another session, adopt the parsed session the dialog
                ' hands over instead of re-reading it.
                If dlg.Mode = 2 Then referenceSessionData = dlg.OtherSession
                SettingsStore.SaveVideoSettings(currentVideoPath, settings)
            End If
        End Using
        ' The delta is worked out only after the dialog has closed and the settings are saved.
        If saved Then
            ShowVideoStatus("Working out the delta...", 3000)
            Await ComputeDeltaAsync()
        End If
    End Function

    ''' <summary>
    ''' The assistant's session step: finds the session this video was
    ''' recorded in - from the link saved on an earlier run, from the session
    ''' RaceStudio is showing, or by the video's recording time - and
    ''' otherwise lets the user check again or choose it.
    ''' </summary>
    Private Async Sub AssistShowSession()
        Dim version = BeginStep(AssistStep.Session, "Which session is this video from?", False)
        assistWindow.SetBody("Looking for the session...")
        ' The Next button is disabled with a do-nothing action while the search runs.
        assistWindow.SetNext("Next", Sub()
                                     End Sub, False)

        Dim sessionFilePath As String = Nothing
        Dim foundSession As SessionInfo = Nothing
        Dim sessionMatched = False

        ' Waits at most 5 seconds (50 × 100 ms) for the player to report a length, and stops as
        ' soon as it does. If it never does, the search still runs with a zero length.
        For i = 1 To 50
            If mediaPlayer.Length > 0 Then Exit For
            Await Task.Delay(100)
        Next

        ' A session linked to the video on an earlier run is read straight
        ' from its file.
        foundSession = Nothing
        sessionFilePath = SettingsStore.LoadVideoSettings(currentVideoPath).SessionFilePath
        If Not String.IsNullOrWhiteSpace(sessionFilePath) AndAlso File.Exists(sessionFilePath) Then
            foundSession = Await Task.Run(Function() SessionFinder.GetInfo(sessionFilePath, 0))
        End If
        ' Only a saved link counts as matched. A matched session skips both RaceStudio and the
        ' time search, and assistTitle is left as it was.
        sessionMatched = foundSession IsNot Nothing

        ' Otherwise ask RaceStudio which session it's showing.
        If Not sessionMatched Then
            Dim detected = Await DetectRaceStudioSessionAsync()
            foundSession = detected.Item1
            ' The title is kept even when no session was found, so "Choose session..." can start
            ' from it.
            assistTitle = detected.Item2
        End If

        Await EmbeddedTimeAsync()
        Dim recordingStarts = VideoRecordedStarts()

        ' Unless RaceStudio's session already covers the video's recording
        ' time, look for the session that was running at that time.
        If version = assistVersion AndAlso Not sessionMatched AndAlso recordingStarts.Count > 0 AndAlso
           Not (foundSession IsNot Nothing AndAlso
                recordingStarts.Any(Function(started) RanDuringVideo(foundSession, started))) Then
            Dim recordedAt = recordingStarts(0)
            ' Length can be zero or negative when unknown, so it is clamped to zero before use.
            Dim videoLength = TimeSpan.FromMilliseconds(Math.Max(0, mediaPlayer.Length))
            assistWindow.SetBody($"Looking for the session that was running at {recordedAt:h:mm tt} on {recordedAt:ddd d MMM}...")
            Dim sessionsFound = Await Task.Run(Function() sessionFinder.FindByTime(recordingStarts, videoLength, RecordingSlack, TimeZoneShifts))
            ' With several sessions covering the recording time, only the first is used.
            If sessionsFound.Count > 0 Then foundSession = sessionsFound(0)
        End If

        ' Each await above can outlast this step, because the user may restart or leave it in the
        ' meantime. A stale run ends here without touching the window.
        If version = assistVersion Then
            If foundSession Is Nothing Then
                BeginStep(AssistStep.Session, "Which session is this video from?", False)
                assistWindow.SetBody("TalvaLin couldn't find an AiM session that was running when this video was recorded." & vbCrLf & vbCrLf &
                                     "Open the session in Race Studio and click ""Check again"", or choose it from your sessions.")
                assistWindow.AddOption("Check again", AddressOf AssistShowSession)
                assistWindow.SetNext("Choose session...", AddressOf AssistPickSession, True)
            Else
                AssistConfirmSession(foundSession)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user choose the session, starting from RaceStudio's session
    ''' title when there is one.
    ''' </summary>
    Private Async Sub AssistPickSession()
        Dim version = assistVersion
        Dim picked As SessionInfo = Nothing
        picked = Await PickSessionAsync(assistTitle, assistWindow)
        ' The version is taken before the picker opens, so a pick made after the assistant moved
        ' to another step is dropped.
        If version <> assistVersion OrElse picked Is Nothing Then Return
        AssistConfirmSession(picked)
    End Sub

    ''' <summary>
    ''' Loads the chosen session and takes it to the start/finish line step,
    ''' or re-prompts if it can't be read or has no GPS positions.
    ''' </summary>
    Private Async Sub AssistUseSession(session As SessionInfo)
        Dim version = BeginStep(AssistStep.Session, "Loading the session...", False)
        assistWindow.SetBody(DescribeSession(session))
        assistWindow.SetNext("Next", Sub()
                                     End Sub, False)

        Dim loaded = telemetryData
        ' Telemetry already loaded from the same file is reused. Paths are compared ignoring case.
        If loaded Is Nothing OrElse Not loaded.IsLoaded OrElse
           Not String.Equals(loaded.SourcePath, session.SourcePath, StringComparison.OrdinalIgnoreCase) Then
            ' The channels and path are taken on the UI thread before the background read starts.
            Dim channels = CurrentOverlayStyle().Channels.Clone()
            Dim sourcePath = session.SourcePath
            loaded = Await Task.Run(Function() ReadSessionTelemetry(sourcePath, channels))
        End If

        ' Same guard as in AssistShowSession: a load that finishes after the step changed is
        ' discarded.
        If version <> assistVersion Then Return
        If loaded Is Nothing OrElse Not loaded.IsLoaded Then
            BeginStep(AssistStep.Session, "That session couldn't be read", False)
            assistWindow.SetBody($"TalvaLin couldn't read {Path.GetFileName(session.SourcePath)}.{vbCrLf}{XrkReader.LastError}")
            assistWindow.SetNext("Choose session...", AddressOf AssistPickSession, True)
            Return
        End If
        If Not LineCrossings.HasGps(loaded) Then
            BeginStep(AssistStep.Session, "That session has no GPS positions", False)
            assistWindow.SetBody("Syncing at the start/finish line needs the logger's GPS positions, and this session doesn't have any.")
            assistWindow.SetNext("Choose session...", AddressOf AssistPickSession, True)
            Return
        End If

        ' The link is saved only once the session reads and has GPS, so a later run finds it
        ' directly.
        SaveSessionLink(session)
        If loaded IsNot telemetryData Then ApplyTelemetry(loaded)
        assistData = loaded
        AssistShowFindLine()
    End Sub

    Private Async Sub mnuExportOverlay_Click(sender As Object, e As EventArgs) Handles mnuExportOverlay.Click
        ' Exporting needs an open video and ffmpeg; the overlay also needs
        ' the session's telemetry.
        If exportInProgress Then Return
        If String.IsNullOrEmpty(currentVideoPath) OrElse mediaPlayer Is Nothing OrElse
           mediaPlayer.Length <= 0 Then
            MessageBox.Show("Open a video first.", ExportTitle, MessageBoxButtons.OK,
                              MessageBoxIcon.Information)
            Return
        End If
        If OverlayExporter.FindFfmpeg() Is Nothing Then
            MessageBox.Show("Exporting needs ffmpeg, which wasn't found." & vbCrLf & vbCrLf &
                            "Put ffmpeg.exe in an ""ffmpeg"" folder next to TalvaLin, or add it to your PATH.",
                            ExportTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Only one export dialog is open at a time; another click brings it forward.
        If exportDialog IsNot Nothing AndAlso Not exportDialog.IsDisposed Then
            exportDialog.Activate()
            Return
        End If
        Dim hasTelemetry = Await EnsureTelemetryAsync(False)
        ' The handler is Async Sub, so another click can run while telemetry loads. Both checks
        ' are repeated so a second export or a second dialog isn't started.
        If exportInProgress Then Return
        If exportDialog IsNot Nothing AndAlso Not exportDialog.IsDisposed Then Return
        ' An offset of exactly zero is treated as not synced yet.
        Dim noOverlayReason As String = Nothing
        If Not hasTelemetry Then
            noOverlayReason = "No overlay: this video isn't synced to an AiM session yet (More > Sync Assistant)."
        ElseIf videoOffsetSeconds = 0 Then
            noOverlayReason = "No overlay: the video isn't synced to its data yet (More > Sync Assistant)."
        End If
        exportDialog = New frmExportRange(If(hasTelemetry, telemetryData, Nothing),
                                          videoOffsetSeconds, Function() GetVideoPositionSeconds(),
                                          mediaPlayer.Length / 1000.0, trialMode, noOverlayReason)
        exportDialog.TopMost = TopMost
        AddHandler exportDialog.ExportChosen, AddressOf OnExportChosen
        ' Previewing can change overlay visibility, so the earlier state is captured here. On
        ' close the overlay is restored only if it was visible before.
        Dim hadOverlay = telemetryOverlayVisible
        AddHandler exportDialog.OverlayPreviewChanged, AddressOf PreviewExportOverlay
        AddHandler exportDialog.FormClosed,
            Sub()
                If hadOverlay Then
                    telemetryOverlayVisible = True
                    RestoreDisplayedOverlayAfterPreview()
                End If
            End Sub
        ' Centred over the main window.
        WindowPlacement.ShowOver(exportDialog, Me)
        ' Show the overlay preview if the dialog starts with the overlay included.
        If exportDialog.OverlayIncluded Then PreviewExportOverlay(True)
    End Sub
End Class
