' Links the video that is playing to a recorded session and stores the link in that video's saved
' settings. The non-interactive path reads the raceStudio window title, parses it into an
' Rs3SessionTitle and looks up the matching session. The interactive path adds two fallbacks: a
' session found by the video's recording time, and confirmation and pick dialogs. The
' linkingInProgress flag and currentVideoPath are shared across awaits, and a changed path at the
' end cancels the save.
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports LibVLCSharp.Shared
Imports System.Security.Cryptography
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices.ComTypes
Imports System.Drawing.Imaging

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Async Sub wrapper: the empty Catch discards every exception from ComputeDeltaAsync, so a
    ''' failure never escapes to the UI thread.
    ''' </summary>
    Private Async Sub StartDeltaComputation()
        Try
            Await ComputeDeltaAsync()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Non-interactive linking: a Nothing result covers linking already running, no video, nothing
    ''' detected, or the video changing meanwhile, and then the telemetry reload is skipped.
    ''' </summary>
    Private Async Sub LinkVideoToSession()
        Try
            Dim linked = Await LinkVideoToSessionAsync(False)
            If linked Is Nothing Then Return
            ' Reload telemetry against the newly-linked data so the view stays consistent.
            Await ReloadTelemetryIfLinkChangedAsync()
        Catch
        End Try
    End Sub

    Private Async Function LinkVideoToSessionAsync(interactive As Boolean) As Task(Of SessionInfo)
        ' Guards against re-entry; the Finally below clears the flag on every exit, including
        ' early returns and exceptions.
        If linkingInProgress OrElse String.IsNullOrEmpty(currentVideoPath) Then Return Nothing
        linkingInProgress = True
        ' The path is captured before any await so the check further down can tell whether the
        ' user switched videos while detection ran.
        Dim sourcePath = currentVideoPath
        Try
            Dim detectedTitle As Rs3SessionTitle = Nothing
            Dim detectedSession As SessionInfo = Nothing
            ' Detection needs both the window to be found and its title to parse; otherwise
            ' detectedSession stays Nothing.
            If raceStudio.FindNow() Then
                detectedTitle = Rs3SessionTitle.TryParse(raceStudio.GetTitle())
                If detectedTitle IsNot Nothing Then
                    detectedSession = Await FindActiveSessionAsync(detectedTitle)
                End If
            End If
            ' Without Race Studio's session, the one that ran while the video was recorded is offered.
            If interactive AndAlso detectedSession Is Nothing Then detectedSession = Await SessionRecordedDuringVideoAsync()
            If interactive Then
                ' In interactive mode the user's answer replaces the detected session, and Nothing
                ' from the dialogs aborts linking.
                detectedSession = Await ConfirmOrPickSessionAsync(detectedTitle, detectedSession)
            End If
            If detectedSession Is Nothing OrElse sourcePath <> currentVideoPath Then Return Nothing
            ' Load-modify-save keeps the video's other settings and overwrites only the session
            ' file path and start time.
            Dim settings = SettingsStore.LoadVideoSettings(sourcePath)
            settings.SessionFilePath = detectedSession.SourcePath
            settings.SessionStart = detectedSession.StartTime
            SettingsStore.SaveVideoSettings(sourcePath, settings)
            Return detectedSession
        Finally
            linkingInProgress = False
        End Try
    End Function

    Private Async Function FindActiveSessionAsync(title As Rs3SessionTitle) As Task(Of SessionInfo)
        Dim searchTitle = title
        ' OCR uncertain about time - try title-only matching
        If Not title.HasTime Then
            Dim activeSessions As List(Of LoadedSession) = Nothing
            Dim ocr = ocrReader
            If ocr Is Nothing Then Return Nothing
            Dim sessionsPanel As Bitmap = Nothing
            If Not raceStudio.TryCaptureSessionsPanel(sessionsPanel) Then Return Nothing
            Using sessionsPanel
                'RunOcr here - we already have a panel
                activeSessions = Await Task.Run(Function() LoadedSessionsReader.Read(sessionsPanel, ocr))
            End Using
            Dim activeOnly = activeSessions.Where(Function(l) l.IsActive).ToList()
            ' Zero or several active sessions are ambiguous, so nothing is linked.
            If activeOnly.Count <> 1 Then Return Nothing
            searchTitle = New Rs3SessionTitle() With {
                .VenueType = title.VenueType,
                .Track = title.Track,
                .Vehicle = activeOnly(0).Name,
                .Start = activeOnly(0).Start
                }
        End If

        Dim matches = Await Task.Run(Function() sessionFinder.Find(searchTitle))
        ' The first match is rejected if its session has no crossings, even when later matches
        ' exist.
        If matches.Count = 0 OrElse matches(0).Info.Crossings.Count = 0 Then Return Nothing
        ' When the title had no time and the top two matches tie on name match and time
        ' difference, the choice is ambiguous and nothing is returned.
        If matches.Count > 1 AndAlso
           matches(0).NameMatches = matches(1).NameMatches AndAlso
           matches(0).TimeDifference = matches(1).TimeDifference AndAlso
           Not title.HasTime Then Return Nothing
        Return matches(0).Info
    End Function

    ' The session that was running while the current video was recorded, if any.
    Private Async Function SessionRecordedDuringVideoAsync() As Task(Of SessionInfo)
        ' Awaited first so the embedded recording time is loaded before the start times are read.
        Await EmbeddedTimeAsync()
        Dim starts = VideoRecordedStarts()
        If starts.Count = 0 Then Return Nothing
        ' A negative player length is clamped to zero before it is used as the recording duration.
        Dim length = TimeSpan.FromMilliseconds(Math.Max(0, mediaPlayer.Length))
        Dim found = Await Task.Run(Function() sessionFinder.FindByTime(starts, length, RecordingSlack, TimeZoneShifts))
        Return found.FirstOrDefault()
    End Function

    ' Show a confirmation dialog for the auto-detected session. If the user rejects,
    ' surface the Pick Session dialog. Returns Nothing to signal "abort linking".
    Private Async Function ConfirmOrPickSessionAsync(title As Rs3SessionTitle, detected As SessionInfo) As Task(Of SessionInfo)
        ' With nothing detected there is nothing to confirm, so the picker opens directly.
        If detected Is Nothing Then Return Await PickSessionAsync(title)
        Dim prevLinkedDate As String = ""
        Dim vs = SettingsStore.LoadVideoSettings(currentVideoPath)
        If vs.SessionStart.HasValue Then prevLinkedDate = String.Format("{0:ddd d MMM yyyy h:mm tt}", vs.SessionStart.Value)
        Dim detDate = DescribeSession(detected)
        Dim videoName = Path.GetFileName(currentVideoPath)
        Dim result As DialogResult
        Using frm As New frmConfirmLink(videoName, detDate, prevLinkedDate)
            frm.TopMost = Me.TopMost
            result = frm.ShowDialog(Me)
        End Using
        Select Case result
            Case DialogResult.Yes
                Return detected
            ' OK means the user rejected the detected session and wants to choose another.
            Case DialogResult.OK
                Return Await PickSessionAsync(title)
            ' Any result other than Yes or OK aborts linking.
            Case Else
                Return Nothing
        End Select
    End Function

    Private Async Function PickSessionAsync(
        title As Rs3SessionTitle,
        Optional dialogOwner As Form = Nothing) As Task(Of SessionInfo)
        ' A missing title becomes an empty-track hint so FindAtTrack always receives a value.
        Dim titleHint = If(title, New Rs3SessionTitle() With {.Track = "", .Start = Nothing})
        SafeUpdateStatusLabel(lblStatus, "Finding sessions...",
            Color.FromArgb(33, 150, 243), Color.White)
        ' Only the first batch is fetched here; the SessionLoader delegate lets the dialog load
        ' more through sessionFinder.Search.
        Dim sessions = Await Task.Run(Function() sessionFinder.FindAtTrack(titleHint, frmPickSession.FirstBatch))
        ' load the embedded time, then show the dialog
        Await EmbeddedTimeAsync()
        Dim vidStart = VideoRecordedStart()
        Dim loadSessions As New frmPickSession.SessionLoader(AddressOf sessionFinder.Search)
        ' reset status label
        SafeUpdateStatusLabel(lblStatus, "", Color.LightGray, Color.DarkGray)
        Using frm As New frmPickSession(sessions, If(title Is Nothing, "", title.Track), loadSessions, vidStart)
            frm.TopMost = Me.TopMost
            ' The dialog's owner defaults to this form when no dialogOwner is given; any result
            ' other than OK returns Nothing.
            If frm.ShowDialog(If(dialogOwner, Me)) = DialogResult.OK Then Return frm.SelectedSession
        End Using
        Return Nothing

    End Function

End Class
