' Lets the user play a video in sync with an external application's session clock, reading that
' clock from a chosen screen region with OCR to work out the video offset. Slider clicks and drags
' go through RequestSeek, which throttles seeks using pendingSeekMs, lastSeekTick and seekTimer
' until PerformPendingSeek applies them to mediaPlayer. Window layout depends on controlsVisible,
' videoAspectRatio and the isResizing and isRestoringWindow flags; RestoreWindowSettings sets
' those flags so that AdjustWindowRatio and OnResizeEnd do not reshape a restored size. Window
' state and volume are saved through SettingsStore, and the Safe* helpers hand label and slider
' updates to the UI thread.
Imports System.Net.Http
Imports LibVLCSharp.Shared
Imports LibVLCSharp.WinForms


Partial Public Class Form1
    Inherits Form


    Private Sub btnSelectRegion_Click(sender As Object, e As EventArgs) Handles btnSelectRegion.Click
        ' The target window must be found before its bounds are read, because the region chosen
        ' below is measured relative to those bounds.
        If Not raceStudio.FindNow() Then
            MessageBox.Show("Window not found. Ensure Race Studio 3 (or 2) is running.", "Race Studio Window not found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim bounds = raceStudio.GetBounds()
        If bounds = Rectangle.Empty Then
            MessageBox.Show("Unable to get Race Studio window rectangle.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' The selector returns a rectangle relative to the window; it is offset by the window's
        ' top-left corner to get screen coordinates. For example, window bounds at (100,50) and a
        ' selection of (20,30,200,40) give captureRegion (120,80,200,40).
        Using selector As New RegionSelector(bounds)
            If selector.ShowDialog() = DialogResult.OK Then
                captureRegion = New Rectangle(bounds.Left + selector.SelectedRegion.Left, bounds.Top + selector.SelectedRegion.Top, selector.SelectedRegion.Width, selector.SelectedRegion.Height)
                captureRegionRel = selector.SelectedRegion
                ' Both the absolute and the relative rectangles are saved, so the region can be
                ' rebuilt from the relative one if the window moves.
                SettingsStore.SaveCaptureRegion(captureRegion, captureRegionRel)
                ' Clearing trackedRegion and lastImageFingerprint stops any tracking or
                ' image-comparison state from the old region being reused for the new one.
                trackedRegion = Rectangle.Empty
                lastImageFingerprint = 0
                lblStatus.Text = "Region Saved"
                lblStatus.BackColor = Color.FromArgb(76, 175, 80)
                lblStatus.ForeColor = Color.White
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Sets videoOffsetSeconds from a single OCR reading of the session time. The checks run in
    ''' order: a loaded video, the OCR engine, the target window, and confirmation before an
    ''' existing offset is overwritten. Any failure returns before the offset changes.
    ''' </summary>
    Private Sub btnSetSync_Click(sender As Object, e As EventArgs) Handles btnSetSync.Click
        If String.IsNullOrEmpty(currentVideoPath) OrElse mediaPlayer Is Nothing Then
            MessageBox.Show("Load a video first.", "No video", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If ocrReader Is Nothing Then
            MessageBox.Show("OCR engine not available.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        If Not raceStudio.FindNow() Then
            MessageBox.Show("Race Studio 3 (or 2) is not running", "Sync Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' A zero offset counts as "not yet set", so no confirmation is asked for in that case.
        If videoOffsetSeconds <> 0 Then
            Dim ans = MessageBox.Show(
                $"Current offset is {videoOffsetSeconds:F2}s.{vbCrLf}{vbCrLf}Auto-sync will overwrite this value.{vbCrLf}{vbCrLf}Continue?",
                "Overwrite Existing Offset?",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question)
            If ans = DialogResult.No Then
                Return
            End If
        End If

        lblStatus.Text = "Reading..."
        lblStatus.BackColor = Color.FromArgb(33, 150, 243)
        lblStatus.ForeColor = Color.White

        Dim sessionElapsedMs As Long = 0
        Try
            ' This local shadows the captureRegion field, so the capture and the OCR search mode
            ' both use what CurrentCaptureRegion returns rather than the raw saved field.
            Dim captureRegion As Rectangle = CurrentCaptureRegion()
            Dim bmp As Bitmap = Nothing
            ' TryCapture fails, for example, when the window is minimised. The status is then
            ' shown as a warning rather than an error, and nothing else changes.
            If Not raceStudio.TryCapture(captureRegion, bmp) Then
                lblStatus.Text = "RS3 hidden"
                lblStatus.BackColor = Color.FromArgb(255, 193, 7)
                lblStatus.ForeColor = Color.Black
                MessageBox.Show("Race Studio can't be captured right now (it may be minimised). Restore the Race Studio window and try again.", "Set Sync", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Using bmp
                ' The reading is pushed to the debug snapshot before the Found check, so a failed
                ' read can still be inspected (see lblStatus_DoubleClick).
                Using result As OcrReading = ocrReader.Read(bmp, captureRegion, SearchModeFor(captureRegion))
                    UpdateOcrDebugSnapshot(result.ProcessedImage, result.RawText, result.MatchedLine, result.ElapsedMs, result.TimeMs, result.Found)
                    If Not result.Found Then
                        lblStatus.Text = "No Race Studio Time"
                        lblStatus.BackColor = Color.FromArgb(255, 193, 7)
                        lblStatus.ForeColor = Color.Black
                        MessageBox.Show($"Could not read Race Studio session time from the captured region.{vbCrLf}{vbCrLf}OCR read: {result.RawText}", "Auto-Sync Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If

                    ' Only the time is copied out, because the reading is disposed at the end of
                    ' this Using block.
                    sessionElapsedMs = CLng(result.TimeMs)
                End Using

                ' Offset is video position minus session time. For example, the video at 95,500 ms
                ' and a session reading of 90,000 ms give 95.5 − 90.0 = 5.5 s.
                Dim videoTimeSeconds As Double = mediaPlayer.Time / 1000.0R
                Dim sessionTimeSeconds As Double = sessionElapsedMs / 1000.0R
                videoOffsetSeconds = videoTimeSeconds - sessionTimeSeconds

                ' The offset is stored per video path, then lap ticks, the session link and the
                ' capture timer are refreshed so they all use the new value.
                SettingsStore.SaveSyncOffset(currentVideoPath, videoOffsetSeconds)
                UpdateLapTicks()
                LinkVideoToSession()
                StartCaptureTimer()
                btnToggleSync.Image = LoadIcon("sync-off.png")

                lblStatus.Text = "Syncing"
                lblStatus.BackColor = Color.FromArgb(76, 175, 80)
                lblStatus.ForeColor = Color.White
            End Using
        Catch ex As Exception
            lblStatus.Text = "Error"
            lblStatus.BackColor = Color.Red
            lblStatus.ForeColor = Color.White
            ' Any exception from capture, OCR or the follow-up steps ends up here. If it happens
            ' before the assignment, videoOffsetSeconds keeps its earlier value.
            MessageBox.Show("Error whilst setting sync: " & ex.Message, "Set-Sync Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        ShowAboutDialog()
    End Sub

    ''' <summary>
    ''' On OK the licence dialog switches off trialMode; a cancelled dialog leaves trialMode and the
    ''' status label as they were.
    ''' </summary>
    Private Sub mnuLicence_Click(sender As Object, e As EventArgs) Handles mnuLicence.Click
        Using dlg As New frmLicense()
            dlg.StartupMode = False
            dlg.TopMost = Me.TopMost
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                trialMode = False
                lblStatus.Text = "Licensed"
                lblStatus.BackColor = Color.FromArgb(76, 175, 80)
                lblStatus.ForeColor = Color.White
            End If
        End Using
    End Sub

    Private Sub mnuWebsite_Click(sender As Object, e As EventArgs) Handles mnuWebsite.Click
        ExternalLinks.OpenWebsite()
    End Sub

    Private Sub mnuHideControls_Click(sender As Object, e As EventArgs) Handles mnuHideControls.Click
        ToggleControls()
    End Sub

    Private Sub mnuShortcuts_Click(sender As Object, e As EventArgs) Handles mnuShortcuts.Click
        Using dlg As New frmShortcuts()
            dlg.TopMost = Me.TopMost
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mnuSpeedSuperSlow_Click(sender As Object, e As EventArgs) Handles mnuSpeedSuperSlow.Click
        SetPlaybackSpeed(0.2F)
    End Sub

    Private Sub mnuSpeedSlow_Click(sender As Object, e As EventArgs) Handles mnuSpeedSlow.Click
        SetPlaybackSpeed(0.5F)
    End Sub

    Private Sub mnuSpeedNormal_Click(sender As Object, e As EventArgs) Handles mnuSpeedNormal.Click
        SetPlaybackSpeed(1.0F)
    End Sub

    Private Sub mnuSpeedFast_Click(sender As Object, e As EventArgs) Handles mnuSpeedFast.Click
        SetPlaybackSpeed(1.5F)
    End Sub

    Private Sub mnuSpeedVeryFast_Click(sender As Object, e As EventArgs) Handles mnuSpeedVeryFast.Click
        SetPlaybackSpeed(2.0F)
    End Sub

    ''' <summary>
    ''' A tolerance is used because speeds changed in 0.1 steps build up float rounding. A rate
    ''' within 0.01 of a preset checks that item, and a rate such as 0.7 checks none.
    ''' </summary>
    Private Sub UpdatePlaybackSpeedMenuChecks()
        mnuSpeedSuperSlow.Checked = Math.Abs(currentPlaybackRate - 0.2F) < 0.01F
        mnuSpeedSlow.Checked = Math.Abs(currentPlaybackRate - 0.5F) < 0.01F
        mnuSpeedNormal.Checked = Math.Abs(currentPlaybackRate - 1.0F) < 0.01F
        mnuSpeedFast.Checked = Math.Abs(currentPlaybackRate - 1.5F) < 0.01F
        mnuSpeedVeryFast.Checked = Math.Abs(currentPlaybackRate - 2.0F) < 0.01F
    End Sub


    ''' <summary>
    ''' Splits pnlSeek into the position slider on top and a lap-tick strip of LapStripHeight at the
    ''' bottom. The slider keeps at least 10 px even if the panel is shorter than the strip.
    ''' </summary>
    Private Sub LayoutSeekPanel()
        If pnlSeek.Width > 0 AndAlso pnlSeek.Height > 0 Then
            Dim sliderHeight As Integer = Math.Max(10, pnlSeek.Height - LapStripHeight)
            tbarVidPos.SetBounds(0, 0, pnlSeek.Width, sliderHeight)
            lapTicks.SetBounds(0, sliderHeight, pnlSeek.Width, LapStripHeight)
        End If
    End Sub

    ''' <summary>
    ''' Maps the slider value to a media time in proportion. For example, Value 250 of Maximum 1000
    ''' on a 120,000 ms video gives 30,000 ms.
    ''' </summary>
    Private Sub tbarVidPos_Scroll(sender As Object, e As EventArgs)
        ' While updatingSlider is set, value changes are not treated as user seeks.
        If updatingSlider OrElse mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return

        Dim newPos As Long = CLng(tbarVidPos.Value / tbarVidPos.Maximum * mediaPlayer.Length)
        ShowScrubPosition(newPos)
        RequestSeek(newPos)
    End Sub

    ''' <summary>
    ''' Updates the time label and the telemetry overlay straight away, so scrubbing feels live even
    ''' while the real seek is being throttled.
    ''' </summary>
    Private Sub ShowScrubPosition(timeMs As Long)
        lblCurrentTime.Text = TimeSpan.FromMilliseconds(timeMs).ToString("mm\:ss\.ff")
        UpdateTelemetryOverlay(timeMs / 1000.0R)
    End Sub

    ''' <summary>
    ''' pendingSeekMs always holds the latest target, so seeks that are throttled collapse into one
    ''' seek to the most recent position.
    ''' </summary>
    Private Sub RequestSeek(timeMs As Long)
        pendingSeekMs = timeMs

        ' Leading edge: seek immediately for a responsive click-to-seek, then
        ' coalesce repeats (view-locked seeks are expensive) via a throttle window.
        If Environment.TickCount - lastSeekTick >= MinSeekGapMs Then
            PerformPendingSeek()
            Return
        End If

        ' The timer is created once and reused. It checks every 40 ms whether the MinSeekGapMs gap
        ' since the last seek has passed.
        If seekTimer Is Nothing Then
            seekTimer = New Timer With {.Interval = 40}
            AddHandler seekTimer.Tick, Sub()
                                           ' A negative value means another path (for example
                                           ' EndSeek) has already applied the seek, so the timer
                                           ' just stops.
                                           If pendingSeekMs < 0 Then
                                               seekTimer.Stop()
                                               Return
                                           End If
                                           If Environment.TickCount - lastSeekTick >= MinSeekGapMs Then
                                               PerformPendingSeek()
                                               seekTimer.Stop()
                                           End If
                                       End Sub
        End If
        If Not seekTimer.Enabled Then seekTimer.Start()
    End Sub

    ''' <summary>
    ''' Claims the pending target and sets it to −1 before seeking, so the timer and EndSeek never
    ''' apply the same target twice. Exceptions from setting Time are ignored.
    ''' </summary>
    Private Sub PerformPendingSeek()
        If pendingSeekMs >= 0 AndAlso mediaPlayer IsNot Nothing Then
            Dim targetMs As Long = pendingSeekMs
            pendingSeekMs = -1
            ' Recording the tick here starts the throttle window that RequestSeek and the timer
            ' check.
            lastSeekTick = Environment.TickCount
            Try
                mediaPlayer.Time = targetMs
            Catch
            End Try
        End If
    End Sub

    Private Sub tbarVidPos_MouseUp(sender As Object, e As MouseEventArgs) Handles tbarVidPos.MouseUp
        EndSeek()
    End Sub

    ''' <summary>
    ''' On mouse-up any throttled target is applied at once, so the video ends exactly where the
    ''' user let go.
    ''' </summary>
    Private Sub EndSeek()
        isScrubbing = False
        PerformPendingSeek()
        If mediaPlayer IsNot Nothing AndAlso mediaPlayer.Length > 0 Then UpdateTelemetryOverlay(Nothing)
    End Sub

    ''' <summary>
    ''' Maps the click's X position to a slider value. For example, with a client width of 401 (400
    ''' after the −1) and a click at X=100, frac is 0.25, which on a 0–1000 slider gives Value 250.
    ''' </summary>
    Private Sub tbarVidPos_MouseDown(sender As Object, e As MouseEventArgs) Handles tbarVidPos.MouseDown
        ' Jump the progress bar straight to the clicked position (video-player
        ' behaviour) instead of the default step-hold-only-on-the-thumb.
        If mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return

        Dim tb = DirectCast(sender, TrackBar)
        Dim width As Integer = Math.Max(1, tb.ClientSize.Width - 1)
        Dim frac As Double = e.X / CDbl(width)
        ' Clicks past either end of the slider are clamped into the 0–1 range.
        frac = Math.Max(0, Math.Min(1, frac))

        Dim newValue As Integer = tb.Minimum + CInt((tb.Maximum - tb.Minimum) * frac)
        tb.Value = Math.Max(tb.Minimum, Math.Min(tb.Maximum, newValue))

        Dim newPos As Long = CLng(tb.Value / CDbl(tb.Maximum) * mediaPlayer.Length)
        ' Playback is paused for the scrub and the button shows the play icon. Playback is not
        ' resumed on mouse-up.
        If mediaPlayer.IsPlaying Then
            mediaPlayer.Pause()
            btnPlayPause.Image = LoadIcon("play.png")
        End If
        isScrubbing = True
        ShowScrubPosition(newPos)
        RequestSeek(newPos)
    End Sub

    Private Sub lblStatus_DoubleClick(sender As Object, e As EventArgs) Handles lblStatus.DoubleClick
        ShowOcrInspector()
    End Sub


    ''' <summary>
    ''' keyData includes modifier flags, so each case matches only the bare key: Shift+S, for
    ''' example, does not match Keys.S and falls through to the base handler. Returning True keeps
    ''' the key from reaching the focused control, so the arrow keys step the video instead of
    ''' moving the slider.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Space
                TogglePlayPause()
                Return True

            Case Keys.Right
                StepVideoFrames(1)
                Return True

            Case Keys.Left
                StepVideoFrames(-1)
                Return True

            Case Keys.Up
                StepVideoSeconds(1)
                Return True

            Case Keys.Down
                StepVideoSeconds(-1)
                Return True

            Case Keys.PageUp
                StepVideoSeconds(10)
                Return True

            Case Keys.PageDown
                StepVideoSeconds(-10)
                Return True

            Case Keys.S
                ToggleSyncState()
                Return True

            Case Keys.T
                ToggleTopMostState()
                Return True

            Case Keys.H
                ToggleControls()
                Return True

            Case Keys.M
                If Me.WindowState = FormWindowState.Maximized Then
                    Me.WindowState = FormWindowState.Normal
                Else
                    Me.WindowState = FormWindowState.Maximized
                End If
                Return True

            Case Keys.O
                OpenVideoFile("")
                Return True

            Case Keys.F1
                ExternalLinks.OpenHelpPageAsync()
                Return True

            Case Keys.Oemcomma
                AdjustPlaybackSpeed(-0.1F)
                Return True

            Case Keys.OemPeriod
                AdjustPlaybackSpeed(0.1F)
                Return True

            Case Keys.OemQuestion
                ResetPlaybackSpeed()
                Return True

            ' The main keyboard and numeric keypad keys are grouped so both change the volume by
            ' the same 5-unit step.
            Case Keys.Subtract, Keys.OemMinus
                AdjustVolume(-5)
                Return True

            Case Keys.Add, Keys.Oemplus
                AdjustVolume(5)
                Return True

            Case Keys.D0, Keys.NumPad0
                ToggleMute()
                Return True

        End Select


        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' The form's height grows or shrinks by the panel height, so the video area keeps its size
    ''' when the controls are toggled.
    ''' </summary>
    Private Sub ToggleControls()
        controlsVisible = Not controlsVisible
        pnlControls.Visible = controlsVisible
        If controlsVisible Then
            Me.Size = New Size(Me.Width, Me.Height + pnlControls.Height)
            picToggleControls.Image = LoadIcon("hide-controls.png")
            tip.SetToolTip(picToggleControls, "Hide controls panel   <h>")
        Else
            Me.Size = New Size(Me.Width, Me.Height - pnlControls.Height)
            picToggleControls.Image = LoadIcon("unhide-controls.png")
            tip.SetToolTip(picToggleControls, "Show controls panel   <h>")
        End If

        PositionControlsTogglePic()
        AdjustWindowRatio()
    End Sub

    ''' <summary>
    ''' With controls shown, the toggle icon sits just below the video. With controls hidden, it is
    ''' drawn over the bottom-right corner of the video so it can still be clicked.
    ''' </summary>
    Private Sub PositionControlsTogglePic()
        ' Position picToggleControls in bottom-right corner, always visible
        Dim margin As Integer = 10
        If videoView IsNot Nothing Then
            If controlsVisible Then
                picToggleControls.Image = LoadIcon("hide-controls.png")
                picToggleControls.Location = New Point(Me.ClientSize.Width - picToggleControls.Width - margin, videoView.Bottom + margin)
            Else
                picToggleControls.Image = LoadIcon("unhide-controls.png")
                picToggleControls.Location = New Point(Me.ClientSize.Width - picToggleControls.Width - margin, videoView.Bottom - picToggleControls.Height - margin)
            End If
        End If
        picToggleControls.BringToFront()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        PositionControlsTogglePic()
        PositionTelemetryOverlay()
        ' The toast is re-centred with the same formula ShowVideoStatus uses, so it stays over the
        ' video while the window is resized.
        If pnlToast IsNot Nothing AndAlso pnlToast.Visible Then
            Dim videoRect = videoView.Bounds
            Dim newX As Integer = videoRect.Left + (videoRect.Width - pnlToast.Width) \ 2
            Dim newY As Integer = videoRect.Bottom - pnlToast.Height - 10
            pnlToast.Location = New Point(newX, newY)
            pnlToast.BringToFront()
        End If
    End Sub


    Protected Overrides Sub OnResizeEnd(e As EventArgs)
        MyBase.OnResizeEnd(e)

        ' Make sure the overlay is positioned correctly *after* the drag/resize completes.
        PositionTelemetryOverlay()

        ' RestoreWindowSettings sets this flag so the first resize end after a restore does not
        ' reshape the saved size. The flag is used once and then cleared.
        If skipNextResizeEndAdjust Then
            skipNextResizeEndAdjust = False
            Exit Sub
        End If
        AdjustWindowRatio()
    End Sub

    Private Sub OnVideoViewSizeChanged()
        PositionControlsTogglePic()
        PositionTelemetryOverlay()
    End Sub

    Private Sub OnVideoViewLocationChanged()
        PositionTelemetryOverlay()
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        MyBase.OnLocationChanged(e)
        PositionTelemetryOverlay()
    End Sub


    ''' <summary>
    ''' Sets the client width to match the video area's aspect ratio, based on the height left after
    ''' the controls panel. For example, height 600 with a 60 px panel and a 16:9 ratio gives 540 ×
    ''' 1.778 ≈ 960. A current width of 955 is within the 10 px tolerance and is left unchanged.
    ''' </summary>
    Private Sub AdjustWindowRatio()
        ' isResizing stops re-entry while ClientSize is being set, and isRestoringWindow leaves
        ' the restored size alone until the deferred step in RestoreWindowSettings clears it.
        If isRestoringWindow OrElse isResizing Then Return

        isResizing = True

        Dim controlsHeight As Integer = If(controlsVisible, pnlControls.Height, 0)
        Dim targetWidth As Integer = CInt((Me.ClientSize.Height - controlsHeight) * videoAspectRatio)

        If Math.Abs(targetWidth - Me.ClientSize.Width) > 10 Then
            Me.ClientSize = New Size(targetWidth, Me.ClientSize.Height)
        End If

        isResizing = False
    End Sub

    Private Sub UpdatePinIcon()
        If Me.TopMost Then
            btnToggleTopMost.Image = LoadIcon("unpin-top.png")
        Else
            btnToggleTopMost.Image = LoadIcon("pin-top.png")
        End If
    End Sub

    Private Sub ToggleTopMostState()
        Me.TopMost = Not Me.TopMost

        ' The telemetry overlay follows the main window's topmost state so it stays at the same
        ' z-order level as the video.
        If telemetryOverlay IsNot Nothing AndAlso Not telemetryOverlay.IsDisposed Then
            telemetryOverlay.TopMost = Me.TopMost
        End If

        If Me.TopMost Then
            btnToggleTopMost.Image = LoadIcon("unpin-top.png")
            tip.SetToolTip(btnToggleTopMost, "UnPin video window always on top   <t>")
        Else
            btnToggleTopMost.Image = LoadIcon("pin-top.png")
            tip.SetToolTip(btnToggleTopMost, "Pin video window always on top   <t>")
        End If
    End Sub

    ''' <summary>
    ''' Builds the hidden toast panel and its filling label once; ShowVideoStatus later sets the
    ''' size, position, text and timer interval for each message.
    ''' </summary>
    Private Sub CreateToastControls()
        pnlToast = New Panel With {
            .Visible = False,
            .Size = New Size(140, 30),
            .BackColor = Color.FromArgb(24, 24, 24)
        }
        lblToast = New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Regular)
        }

        ' Assemble
        pnlToast.Controls.Add(lblToast)
        Me.Controls.Add(pnlToast)
        pnlToast.BringToFront()

        ' Timer config
        tmrToast.Interval = 900     ' ms
    End Sub

    Private Function GetVideoScreenRect() As Rectangle
        Return videoView.RectangleToScreen(videoView.ClientRectangle)
    End Function

    ''' <summary>
    ''' Each call restarts the hide timer, so a quick run of messages keeps the toast visible until
    ''' durationMs after the last one.
    ''' </summary>
    Private Sub ShowVideoStatus(ByVal message As String, Optional ByVal durationMs As Integer = 900)
        If pnlToast IsNot Nothing AndAlso lblToast IsNot Nothing Then
            ' Update text
            lblToast.Text = message

            ' Auto-size toast width to the text (keeps a small min width)
            Using g As Graphics = Me.CreateGraphics()
                Dim sz As SizeF = g.MeasureString(message, lblToast.Font)
                ' The width is the measured text plus 20 px of padding, with a 96 px minimum. For
                ' example, text 70.3 px wide rounds up to 71, plus 20 is 91, which is raised to
                ' 96.
                Dim w As Integer = Math.Max(96, CInt(Math.Ceiling(sz.Width)) + 20) ' padding
                pnlToast.Size = New Size(w, 30)
            End Using

            ' Center horizontally over video display, put near bottom (10px margin)
            Dim r = videoView.Bounds
            Dim newX As Integer = r.Left + (r.Width - pnlToast.Width) \ 2
            Dim newY As Integer = r.Bottom - pnlToast.Height - 10
            pnlToast.Location = New Point(newX, newY)

            ' Show and (re)start the hide timer
            pnlToast.Visible = True
            pnlToast.BringToFront()
            tmrToast.Stop()
            tmrToast.Interval = durationMs
            tmrToast.Start()
        End If
    End Sub

    Private Sub tmrToast_Tick(sender As Object, e As EventArgs) Handles tmrToast.Tick
        tmrToast.Stop()
        If pnlToast IsNot Nothing Then
            pnlToast.Visible = False
        End If
    End Sub


    Private Sub ShowAboutDialog()
        Using dlg As New frmAbout()
            dlg.TopMost = Me.TopMost
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub SaveWindowSettings()
        ' Existing settings are loaded first, so only the Window section is replaced and any other
        ' saved fields are kept.
        Dim app = SettingsStore.LoadAppSettings()
        ' When maximised or minimised, RestoreBounds supplies the normal-state bounds, so a
        ' screen-filling size is not saved. Those bounds take in the frame, which is taken off to
        ' give the client size.
        If Me.WindowState = FormWindowState.Normal Then
            app.Window = New WindowSettings With {
                    .Left = Me.Left,
                    .Top = Me.Top,
                    .ClientWidth = Me.ClientSize.Width,
                    .ClientHeight = Me.ClientSize.Height,
                    .TopMost = Me.TopMost,
                    .ControlsVisible = Me.controlsVisible,
                    .Volume = If(mediaPlayer IsNot Nothing AndAlso mediaPlayer.Volume >= 0, mediaPlayer.Volume, lastVolume),
                    .TelemetryFracX = telemetryOverlayFracX,
                    .TelemetryFracY = telemetryOverlayFracY
            }
        Else
            app.Window = New WindowSettings With {
                    .Left = Me.RestoreBounds.Left,
                    .Top = Me.RestoreBounds.Top,
                    .ClientWidth = Me.RestoreBounds.Width - Me.SizeFromClientSize(Size.Empty).Width,
                    .ClientHeight = Me.RestoreBounds.Height - Me.SizeFromClientSize(Size.Empty).Height,
                    .TopMost = Me.TopMost,
                    .ControlsVisible = Me.controlsVisible,
                    .Volume = If(mediaPlayer IsNot Nothing AndAlso mediaPlayer.Volume >= 0, mediaPlayer.Volume, lastVolume),
                    .TelemetryFracX = telemetryOverlayFracX,
                    .TelemetryFracY = telemetryOverlayFracY
            }
        End If
        SettingsStore.SaveAppSettings(app)
    End Sub
    ''' <summary>
    ''' Saved bounds are applied only if they are at least 300×200 and intersect some screen's
    ''' working area. Topmost, volume and overlay position are restored whenever saved settings
    ''' exist, even if the bounds are rejected.
    ''' </summary>
    Private Sub RestoreWindowSettings()
        Dim app = SettingsStore.LoadAppSettings()
        Dim ws As WindowSettings = app?.Window
        If ws IsNot Nothing AndAlso ws.ClientWidth >= 300 AndAlso ws.ClientHeight >= 200 Then
            Dim rect As New Rectangle(ws.Left, ws.Top, ws.ClientWidth, ws.ClientHeight)
            If Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(rect)) Then
                ' Both flags keep the resize handlers from running AdjustWindowRatio over the size
                ' being restored.
                isRestoringWindow = True
                skipNextResizeEndAdjust = True
                Me.StartPosition = FormStartPosition.Manual

                Dim screenBounds As Rectangle = Screen.FromPoint(New Point(ws.Left, ws.Top)).WorkingArea
                Dim newLeft As Integer = ws.Left
                Dim newTop As Integer = ws.Top
                Dim newWidth As Integer = ws.ClientWidth
                Dim newHeight As Integer = ws.ClientHeight

                ' Clamp to screen size
                If newWidth > screenBounds.Width Then newWidth = screenBounds.Width
                If newHeight > screenBounds.Height Then newHeight = screenBounds.Height

                ' Clamp to visible on screen
                newLeft = Math.Max(screenBounds.Left, Math.Min(newLeft, screenBounds.Right - newWidth))
                newTop = Math.Max(screenBounds.Top, Math.Min(newTop, screenBounds.Bottom - newHeight))

                Me.Location = New Point(newLeft, newTop)
                Me.ClientSize = New Size(newWidth, newHeight)

                ' Adjust everything on next tick:
                Me.BeginInvoke(Sub()
                                   isRestoringWindow = False
                                   PositionControlsTogglePic()
                               End Sub)
            End If
            Me.TopMost = ws.TopMost
            UpdatePinIcon()
            ' Volume is clamped to 0–100. A saved 0 keeps the player muted but leaves lastVolume
            ' at 100, so there is a non-zero level to return to.
            Dim rv As Integer = Math.Max(0, Math.Min(100, ws.Volume))
            lastVolume = If(rv > 0, rv, 100)
            If mediaPlayer IsNot Nothing Then mediaPlayer.Volume = rv
            telemetryOverlayFracX = ws.TelemetryFracX
            telemetryOverlayFracY = ws.TelemetryFracY
        End If
    End Sub

    ''' <summary>
    ''' Updates are skipped silently when the control is missing, disposed, or has no handle yet.
    ''' Calls from other threads are posted with BeginInvoke and return before the text changes.
    ''' </summary>
    Private Sub SafeUpdateLabel(lbl As Label, text As String)
        If lbl IsNot Nothing AndAlso
       Not lbl.IsDisposed AndAlso
       lbl.IsHandleCreated Then

            If lbl.InvokeRequired Then
                lbl.BeginInvoke(Sub()
                                    lbl.Text = text
                                End Sub)
            Else
                lbl.Text = text
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like SafeUpdateLabel, but text and colours are set together inside one posted call, so
    ''' they always change together.
    ''' </summary>
    Private Sub SafeUpdateStatusLabel(lbl As Label, text As String, backColor As Color, foreColor As Color)
        If lbl IsNot Nothing AndAlso
       Not lbl.IsDisposed AndAlso
       lbl.IsHandleCreated Then

            If lbl.InvokeRequired Then
                lbl.BeginInvoke(Sub()
                                    lbl.Text = text
                                    lbl.BackColor = backColor
                                    lbl.ForeColor = foreColor
                                End Sub)
            Else
                lbl.Text = text
                lbl.BackColor = backColor
                lbl.ForeColor = foreColor
            End If
        End If
    End Sub

    Private Sub SafeUpdateTrackBar(tb As TrackBar, value As Integer)
        'Clamp between min and max
        If tb IsNot Nothing AndAlso Not tb.IsDisposed AndAlso tb.IsHandleCreated Then
            ' The value is clamped on the calling thread against the current Minimum and Maximum,
            ' then the same clamped value is posted or set.
            Dim v As Integer = Math.Max(Math.Min(value, tb.Maximum), tb.Minimum)
            'Marshal to UI thread if needed
            If tb.InvokeRequired Then
                tb.BeginInvoke(Sub()
                                   tb.Value = v
                               End Sub)
            Else
                tb.Value = v
            End If

        End If
    End Sub

End Class
