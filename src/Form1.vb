' Plays a video through LibVLC and ties it to lap telemetry. Opening a file first clears
' everything tied to the previous clip. It then restores that video's saved sync offset and
' telemetry link, starts a background session index, and may open the sync assistant. The step,
' seek, speed and volume helpers act on the shared mediaPlayer and then bring the time labels,
' trackbar and telemetry overlay back in line with its time. The justloaded and isSeekingVideo
' flags coordinate these helpers with the VLC TimeChanged handler.
Imports System.IO
Imports System.Net.Http
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Threading
Imports LibVLCSharp.Shared
Imports LibVLCSharp.WinForms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Const ExportTitle As String = "Export video"
    ''' <summary>
    ''' Closed whenever a new video is opened, so an export never runs against the wrong clip.
    ''' </summary>
    Private exportDialog As frmExportRange
    ''' <summary>
    ''' Day count handed to sessionFinder.IndexRecent on each background indexing run.
    ''' </summary>
    Private Const IndexDays As Integer = 180
    ''' <summary>
    ''' Replaced on each indexing run; StopBackgroundIndexing cancels the current one.
    ''' </summary>
    Private indexCancel As CancellationTokenSource
    ' The window that walks you through the sync and the state as you step
    ' through it.
    Private assistWindow As frmSyncAssistant
    Private assistVersion As Integer
    Private assistTitle As Rs3SessionTitle
    Private assistData As TelemetryData
    Private assistVideoSeconds As Double
    Private assistOldOffset As Double
    Private assistOldSession As String
    Private assistJumpDone As Boolean
    Private assistCrossingIndex As Integer
    Private assistCrossings As List(Of LineCrossing)
    Private assistReading As Rs3CursorReading
    Private assistRestoreTopMost As Boolean
    Private assistRemarkLine As Boolean
    Private assistSuggestedOffset As Double?
    Private assistEngineCts As CancellationTokenSource
    ''' <summary>
    ''' Status glyphs shown as step markers.
    ''' </summary>
    Private Const Tick As String = "✔"
    Private Const Cross As String = "✖"
    Private Const Waiting As String = "○"
    Private Const Warn As String = "⚠"
    ''' <summary>
    ''' Reset to Nothing each time a video opens, so a result for the previous file is never reused.
    ''' </summary>
    Private embeddedTimeTask As Task(Of Date?)
    Private embeddedTimePath As String
    Private overlayStyle As OverlaySettings
    Private Const TrimTitle As String = "Trim video"
    Private strStartupVideoPath As String
    Private ReadOnly videoView As VideoView
    Private ReadOnly pnlControls As Panel
    Private ReadOnly topRow As FlowLayoutPanel
    Private libVLC As LibVLCSharp.Shared.LibVLC
    Private mediaPlayer As LibVLCSharp.Shared.MediaPlayer
    Private ocrReader As OcrReader
    Private lastCapturedBmp As Bitmap
    Private lastSessTMs As Long?
    Private lastOcrReadAt As Date?
    Private ocrInspector As frmOcrInspector
    Private lastOcrMs As Long?
    Private lastVideoPositionSeconds As Double?
    Private lastLoadedOffsetSeconds As Double?
    Private pnlToast As Panel
    Private lblToast As Label
    Private telemetryData As TelemetryData
    Private telemetryOverlay As frmTelemetryOverlay
    Private telemetryOverlayFracX As Double?
    Private telemetryOverlayFracY As Double?
    Private seekTimer As System.Windows.Forms.Timer
    Private Const MinSeekGapMs As Integer = 120
    Private Const LapStripHeight As Integer = 9

    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, insertAfter As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As UInteger) As Boolean
    End Function

    ' SHFILEOPSTRUCTW, as SHFileOperation takes it.
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure ShFileOpStruct
        Public hwnd As IntPtr
        Public wFunc As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public pFrom As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pTo As String
        Public fFlags As Short
        <MarshalAs(UnmanagedType.Bool)> Public fAnyOperationsAborted As Boolean
        Public hNameMappings As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public lpszProgressTitle As String
    End Structure

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SHFileOperation(ByRef op As ShFileOpStruct) As Integer
    End Function

    ' How far a session may fall outside the video's recording and still count
    ' as running during it, since camera and logger clocks rarely agree exactly.
    Private Shared ReadOnly RecordingSlack As System.TimeSpan = System.TimeSpan.FromMinutes(10)

    ' The offsets, in minutes, a logger or camera clock can carry away from the
    ' computer's own (and so from a recording time read off the camera file).
    Private Shared ReadOnly TimeZoneShifts As Integer() =
        {-30, 30, -60, 60, -90, 90, -120, 120}

    Private Shared ReadOnly CheckInterval As System.TimeSpan = System.TimeSpan.FromHours(24)

    ''' <summary>
    ''' Builds text such as "Lap 3 (&lt;lap time&gt;), &lt;track&gt;"; the bracketed time is left
    ''' out when GetLapDuration has no value for that lap.
    ''' </summary>
    Private Shared Function DescribeReference(data As TelemetryData, lap As Integer) As String
        Dim d = data.GetLapDuration(lap)
        Return $"Lap {lap}" & If(d.HasValue, " (" & OverlayRenderer.FormatLapTime(d.Value) & ")", "") & ", " & data.Track
    End Function

#Region "Export via main menu"

    Private referenceSessionData As TelemetryData

    ''' <summary>
    ''' Each branch acts only when the overlay is not already in the requested state. Showing also
    ''' needs loaded telemetry, so calling this repeatedly with the same flag does nothing extra.
    ''' </summary>
    Private Sub PreviewExportOverlay(show As Boolean)
        If show Then
            If Not telemetryOverlayVisible AndAlso telemetryData IsNot Nothing AndAlso telemetryData.IsLoaded Then
                ShowTelemetryOverlay()
            End If
        ElseIf telemetryOverlayVisible Then
            HideTelemetryOverlay()
        End If
    End Sub

    Private Sub RestoreDisplayedOverlayAfterPreview()
        ' Shows the overlay unconditionally, whatever state the preview left it in.
        ShowTelemetryOverlay()
    End Sub

    ' The player's position in seconds of the video, which the export dialog offsets itself.
    Private Function GetVideoPositionSeconds() As Double
        ' Returns 0 until VLC reports a positive length, such as just after opening.
        If mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return 0
        Return mediaPlayer.Time / 1000.0
    End Function

#End Region

#Region "Video opening and playback"

    ''' <summary>
    ''' An empty argument opens a file picker. Cancelling returns before any state is touched, so
    ''' the current video keeps playing.
    ''' </summary>
    Private Sub OpenVideoFile(Optional strVideoFile As String = "")
        If strVideoFile = "" Then
            Using ofd As New OpenFileDialog()
                ofd.Filter = "Video Files|*.mp4;*.mov;*.mkv;*.avi|All files|*.*"
                If ofd.ShowDialog(Me) = DialogResult.OK Then
                    currentVideoPath = ofd.FileName
                Else
                    Return
                End If
            End Using
        Else
            currentVideoPath = strVideoFile
        End If

        If String.IsNullOrWhiteSpace(currentVideoPath) Then Return

        ' Tears down everything tied to the previous clip before opening the new one. This covers
        ' the export dialog, the sync assistant, telemetry and the offset, and lap ticks are
        ' redrawn empty.
        If exportDialog IsNot Nothing AndAlso Not exportDialog.IsDisposed Then exportDialog.Close()
        CloseSyncAssistant()
        telemetryData = Nothing
        videoOffsetSeconds = 0
        UpdateLapTicks()
        tbarVidPos.Value = tbarVidPos.Minimum
        lblCurrentTime.Text = "00:00.00"
        UpdateTelemetryOverlay(Nothing)

        OpenVideo(currentVideoPath)
        StartBackgroundIndexing()
        ' Read after the reset, so a video with no saved offset ends up at 0.
        videoOffsetSeconds = SettingsStore.LoadSyncOffset(currentVideoPath)
        UpdateLapTicks()
        Dim savedTelemetry = SettingsStore.LoadVideoSettings(currentVideoPath)
        Dim promptForLink = False
        ' A saved CSV path is used only if the file still exists. Otherwise the link lookup is
        ' deferred to LoadLinkedTelemetryQuietly at the end, after the status bar is set.
        If Not String.IsNullOrWhiteSpace(savedTelemetry.TelemetryCsvPath) AndAlso
           IO.File.Exists(savedTelemetry.TelemetryCsvPath) Then
            TryLoadTelemetryFromFile(savedTelemetry.TelemetryCsvPath, False)
        Else
            telemetryData = Nothing
            UpdateTelemetryMenuText()
            UpdateLapTicks()
            promptForLink = True
        End If

        ' Capture is stopped for the new clip. It restarts below only when there is a saved
        ' offset, an OCR reader, a running Race Studio and a non-empty capture region.
        If captureTimer.Enabled Then
            captureTimer.Stop()
            btnToggleSync.Image = LoadIcon("sync.png")
        End If

        lblStatus.Text = "Video Loaded"
        lblStatus.BackColor = Color.FromArgb(33, 150, 243)
        lblStatus.ForeColor = Color.White
        embeddedTimeTask = Nothing

        Dim recordedAt = VideoRecordedStart()
        ' Prefers the recording start read from the video. Without one, it falls back to the
        ' file's last write time for the window title.
        Dim stamp As Date = If(recordedAt, IO.File.GetLastWriteTime(currentVideoPath))
        Me.Text = "TalvaLin - " & stamp.ToString("yyyy, MMM dd h:mm tt")
        ShowRecordingTimeWhenKnown()

        btnPlayPause.Image = LoadIcon("play.png")
        If videoOffsetSeconds <> 0 AndAlso ocrReader IsNot Nothing AndAlso raceStudio.IsRunning() AndAlso Not CurrentCaptureRegion().IsEmpty Then
            StartCaptureTimer()
            lblStatus.Text = "Syncing"
            lblStatus.BackColor = Color.FromArgb(76, 175, 80)
            lblStatus.ForeColor = Color.White
        End If
        ' Checked after the Syncing branch, so when Race Studio is not running this label replaces
        ' "Video Loaded".
        If Not raceStudio.IsRunning() Then
            lblStatus.Text = "Race Studio not Running"
            lblStatus.BackColor = Color.LightGray
            lblStatus.ForeColor = Color.DarkGray
        End If
        If promptForLink Then LoadLinkedTelemetryQuietly()
        ' An offset of exactly 0 is treated as "never synced", so the assistant opens only for
        ' such videos when XrkReader is available.
        If videoOffsetSeconds = 0 AndAlso XrkReader.IsAvailable Then ShowSyncAssistant()

    End Sub

    ''' <summary>
    ''' Starts playback muted with justloaded set. MediaPlayer_TimeChanged then pauses on the first
    ''' tick and unmutes, so the first frame appears without audio.
    ''' </summary>
    Private Sub OpenVideo(path As String)
        Try
            videoReady = False
            justloaded = True
            mediaPlayer.Mute = True
            Using media As New Media(libVLC, path, FromType.FromPath)
                mediaPlayer.Play(media)
            End Using
            ' Assumes 16:9 until something else sets the ratio.
            videoAspectRatio = 16.0 / 9.0
            ' New video: start at 1.0x, not the previous clip's speed.
            currentPlaybackRate = 1.0F
            ' A failed rate change is ignored; currentPlaybackRate is already back at 1.0.
            Try : mediaPlayer.SetRate(1.0F) : Catch : End Try
            mediaPlayer.Volume = lastVolume
        Catch ex As Exception
            MessageBox.Show("Error opening video: " & ex.Message, "Video error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub TogglePlayPause()
        If mediaPlayer Is Nothing Then Return
        ' If the user presses play before the first TimeChanged tick, clearing justloaded here
        ' stops that handler from pausing the video again.
        If justloaded Then
            justloaded = False
            mediaPlayer.Mute = False
        End If
        If mediaPlayer.IsPlaying Then
            mediaPlayer.Pause()
            btnPlayPause.Image = LoadIcon("play.png")
        Else
            mediaPlayer.Play()
            btnPlayPause.Image = LoadIcon("pause.png")
        End If
    End Sub

    Private Sub StepVideoSeconds(seconds As Double)
        If mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return

        If mediaPlayer.IsPlaying Then mediaPlayer.Pause()

        ' Target is clamped to the clip. For example, at 2000 ms a step of -5 s gives -3000, which
        ' is clamped to 0.
        Dim target = mediaPlayer.Time + CLng(seconds * 1000)
        target = Math.Max(0, Math.Min(mediaPlayer.Length, target))
        mediaPlayer.Time = target
        btnPlayPause.Image = LoadIcon("play.png")
        UpdateTimeLabel()
        UpdateTelemetryOverlay(Nothing)
    End Sub

    Private Sub StepVideoFrames(frameDelta As Integer)
        If mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return

        If mediaPlayer.IsPlaying Then
            mediaPlayer.Pause()
        End If

        ' Frame length is rounded to whole milliseconds. At 30 fps 33.3 rounds to 33 ms, and at
        ' 59.94 fps 16.68 rounds to 17 ms. Without a usable rate (1 or less) it uses 33 ms, so
        ' long frame-by-frame runs drift slightly.
        Dim frameMs As Integer = CInt(If(frameRate > 1.0, 1000.0 / frameRate, 33.0))
        Dim target = mediaPlayer.Time + CLng(frameDelta * frameMs)

        target = Math.Max(0, Math.Min(mediaPlayer.Length, target))
        mediaPlayer.Time = target
        btnPlayPause.Image = LoadIcon("play.png")
        UpdateTimeLabel()
        UpdateTelemetryOverlay(Nothing)
    End Sub

    Private Sub SeekVideoToSeconds(seconds As Double)
        If mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return

        If seconds < 0 Then seconds = 0
        ' Re-entrancy guard. While set, MediaPlayer_TimeChanged also skips its label and trackbar
        ' updates, so the two do not fight over the controls.
        If isSeekingVideo Then Return

        Try
            isSeekingVideo = True
            mediaPlayer.Time = CInt(seconds * 1000)
            UpdateTimeLabel()
            UpdateTelemetryOverlay(Nothing)
        Finally
            isSeekingVideo = False
        End Try
    End Sub

    Private Sub UpdateTimeLabel()
        If mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return

        Dim cur = TimeSpan.FromMilliseconds(mediaPlayer.Time).ToString("mm\:ss\.ff")
        Dim total = TimeSpan.FromMilliseconds(mediaPlayer.Length).ToString("mm\:ss\.ff")
        lblCurrentTime.Text = cur
        lblTotalTime.Text = total

        ' Trackbar value is proportional to time. For example, 30000 of 120000 ms with Maximum
        ' 1000 gives 250, and out-of-range results leave the bar unchanged.
        Dim frac = mediaPlayer.Time / mediaPlayer.Length
        Dim pos As Integer = CInt(frac * tbarVidPos.Maximum)
        If pos >= tbarVidPos.Minimum AndAlso pos <= tbarVidPos.Maximum Then tbarVidPos.Value = pos
    End Sub

    Private Sub AdjustPlaybackSpeed(delta As Single)
        If mediaPlayer Is Nothing Then Return
        Dim newRate As Single = currentPlaybackRate + delta
        ' Clamp to a sensible range so repeated presses don't go silly.
        If newRate < 0.1F Then newRate = 0.1F
        If newRate > 5.0F Then newRate = 5.0F
        currentPlaybackRate = CSng(Math.Round(newRate, 2))
        Try
            mediaPlayer.SetRate(currentPlaybackRate)
            ShowVideoStatus($"Speed {currentPlaybackRate:0.00}x", 900)
        Catch
            ShowVideoStatus("Speed change failed", 900)
        End Try
        UpdatePlaybackSpeedMenuChecks()
    End Sub

    Private Sub ResetPlaybackSpeed()
        If mediaPlayer Is Nothing Then Return
        ' Goes through SetPlaybackSpeed, so the status toast and menu checks update as for any
        ' other speed.
        SetPlaybackSpeed(1.0F)
    End Sub

    Private Sub SetPlaybackSpeed(rate As Single)
        If mediaPlayer Is Nothing Then Return
        If rate < 0.1F Then rate = 0.1F
        If rate > 5.0F Then rate = 5.0F
        currentPlaybackRate = CSng(Math.Round(rate, 2))
        Try
            mediaPlayer.SetRate(currentPlaybackRate)
            ShowVideoStatus($"Speed {currentPlaybackRate:0.00}x", 900)
        Catch
            ShowVideoStatus("Speed change failed", 900)
        End Try
        UpdatePlaybackSpeedMenuChecks()
    End Sub

    Private Sub AdjustVolume(delta As Integer)
        If mediaPlayer Is Nothing Then Return
        Dim v As Integer = mediaPlayer.Volume
        ' A negative reading from the player is treated as 0. The result is clamped to 0 to 100,
        ' for example 95 plus 10 gives 100.
        If v < 0 Then v = 0
        Dim nv As Integer = Math.Max(0, Math.Min(100, v + delta))
        mediaPlayer.Volume = nv
        ' Only non-zero levels are remembered, so ToggleMute has something to restore after volume
        ' is stepped down to 0.
        If nv > 0 Then lastVolume = nv
        ShowVideoStatus($"Volume {nv}%", 900)
    End Sub

    Private Sub ToggleMute()
        If mediaPlayer Is Nothing Then Return
        Dim v As Integer = mediaPlayer.Volume
        If v <= 0 Then
            ' Already muted, restore the last non-zero volume.
            Dim restore As Integer = If(lastVolume > 0, lastVolume, 100)
            mediaPlayer.Volume = restore
            ShowVideoStatus($"Volume {restore}%", 900)
        Else
            ' Mute, remembering what we had so unmute can put it straight back.
            lastVolume = v
            mediaPlayer.Volume = 0
            ShowVideoStatus("Muted", 900)
        End If
    End Sub

#End Region

#Region "Video synchronisation toggle"

    Private Sub ToggleSyncState()
        ' Sync cannot start without an OCR reader.
        If ocrReader Is Nothing Then Return

        ' Starting with no capture region requires FindNow to locate Race Studio first; stopping
        ' is always allowed.
        If Not captureTimer.Enabled AndAlso captureRegion = Rectangle.Empty AndAlso Not raceStudio.FindNow() Then
            ShowVideoStatus("Race Studio isn't running", 2500)
            Return
        End If

        If captureTimer.Enabled Then
            captureTimer.Stop()
            btnToggleSync.Image = LoadIcon("sync.png")
            lblStatus.Text = "Sync Off"
            lblStatus.BackColor = Color.FromArgb(244, 67, 54)
            lblStatus.ForeColor = Color.White
            tip.SetToolTip(btnToggleSync, "Sync video with Race Studio data positiion.   <s>")
        Else
            StartCaptureTimer()
            btnToggleSync.Image = LoadIcon("Sync-off.png")
            lblStatus.Text = "Syncing"
            lblStatus.BackColor = Color.FromArgb(76, 175, 80)
            lblStatus.ForeColor = Color.White
            tip.SetToolTip(btnToggleSync, "Stop Sync with Race Studio data positiion.   <s>")
        End If
    End Sub

#End Region

#Region "VLC event handlers"

    Private Sub MediaPlayer_TimeChanged(sender As Object, e As MediaPlayerTimeChangedEventArgs)
        If mediaPlayer.Length <= 0 Then Return
        ' First tick after OpenVideo while playing: pause on that frame and unmute, completing the
        ' muted preload.
        If justloaded And mediaPlayer.IsPlaying Then
            justloaded = False
            mediaPlayer.Pause()
            mediaPlayer.Mute = False
        End If
        videoReady = True
        ' UI updates are skipped during a programmatic seek or user scrubbing, so the trackbar
        ' does not jump back under the user.
        If Not isSeekingVideo AndAlso Not isScrubbing Then
            Dim cur As String = TimeSpan.FromMilliseconds(e.Time).ToString("mm\:ss\.ff")
            Dim total As String = TimeSpan.FromMilliseconds(mediaPlayer.Length).ToString("mm\:ss\.ff")
            SafeUpdateLabel(lblCurrentTime, cur)
            SafeUpdateLabel(lblTotalTime, total)
            Dim pos As Integer = CInt((mediaPlayer.Time / mediaPlayer.Length) * tbarVidPos.Maximum)
            SafeUpdateTrackBar(tbarVidPos, pos)
            UpdateTelemetryOverlay(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Labels are reset and lap ticks refreshed whenever VLC reports a new length.
    ''' </summary>
    Private Sub MediaPlayer_LengthChanged(sender As Object, e As MediaPlayerLengthChangedEventArgs)
        SafeUpdateLabel(lblCurrentTime, "00:00.00")
        SafeUpdateLabel(lblTotalTime, TimeSpan.FromMilliseconds(e.Length).ToString("mm\:ss\.ff"))
        UpdateLapTicks()
    End Sub

#End Region

#Region "Session indexing and linking"

    Private Shared Function DescribeSession(s As SessionInfo) As String
        ' The vehicle is shown alone when no racer name is recorded. Parts are separated by a
        ' middle dot (ChrW(183)).
        Dim who = If(String.IsNullOrWhiteSpace(s.Racer), s.Vehicle, s.Racer & ", " & s.Vehicle)
        Return $"{s.Track}  " & ChrW(183) &
               $"  {who}  " & ChrW(183) &
               $"  {s.StartTime:ddd d MMM yyyy h:mm tt}"
    End Function


    Private Sub StartBackgroundIndexing()
        ' Only one indexing run at a time, and none without XrkReader. The thread is a
        ' below-normal background thread, so it will not hold the process open.
        If indexRunning OrElse Not XrkReader.IsAvailable Then Return
        indexRunning = True
        indexCancel = New CancellationTokenSource()
        Dim token = indexCancel.Token
        Dim t As New Threading.Thread(Sub() IndexLoop(token)) With {.IsBackground = True,
                                                                    .Priority = Threading.ThreadPriority.BelowNormal,
                                                                    .Name = "Session indexer"}
        t.Start()
    End Sub

    Private Sub IndexLoop(token As CancellationToken)
        Try
            sessionFinder.IndexRecent(IndexDays, token)
        Finally
            indexRunning = False
        End Try
    End Sub


    Private Sub StopBackgroundIndexing()
        ' Null-safe when indexing never started; any exception from Cancel is swallowed.
        Try : indexCancel?.Cancel() : Catch : End Try
    End Sub


    Private Sub ApplyTelemetry(data As TelemetryData)
        ' The data is stored first because every following call reads telemetryData. Delta
        ' computation starts last, once ticks and overlay reflect the new data.
        telemetryData = data
        UpdateTelemetryMenuText()
        UpdateLapTicks()
        PositionTelemetryOverlay()
        UpdateTelemetryOverlay(Nothing)
        StartDeltaComputation()
    End Sub


    Private Sub SaveSessionLink(session As SessionInfo)
        ' Load, change and save, so other settings stored for this video are kept.
        Dim vs = SettingsStore.LoadVideoSettings(currentVideoPath)
        vs.SessionFilePath = session.SourcePath
        vs.SessionStart = session.StartTime
        SettingsStore.SaveVideoSettings(currentVideoPath, vs)
    End Sub

#End Region

End Class
