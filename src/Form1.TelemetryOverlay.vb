' Extends the main form with trim and update menu handlers, a file delete through the Windows
' shell, OCR debug capture and the telemetry overlay. Telemetry flows from a CSV into
' telemetryData, then into an owned overlay form placed over videoView and fed the player time
' minus videoOffsetSeconds. Lap ticks on the position bar use the same offset to map lap starts to
' fractions of the video length. The flag telemetryOverlayVisible, the cached overlayStyle and the
' fractions telemetryOverlayFracX/Y are shared across these methods. ShowTelemetryOverlay sets the
' flag before positioning and updating, because both return early while it is False.
Option Strict On
Option Explicit On

Imports LibVLCSharp.Shared
Imports LibVLCSharp.WinForms
Imports System.IO
Imports Tesseract
Imports System.Drawing.Imaging

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Trim menu"

    ''' <summary>Hangs the two trim items off the <c>Trim</c> menu.</summary>
    Private Sub BuildTrimMenu()
        mnuTrim.DropDownItems.Add(mnuTrimBefore)
        mnuTrim.DropDownItems.Add(mnuTrimAfter)
    End Sub

    Private Sub mnuTrimBefore_Click(sender As Object, e As EventArgs) Handles mnuTrimBefore.Click
        TrimVideo(True)
    End Sub

    Private Sub mnuTrimAfter_Click(sender As Object, e As EventArgs) Handles mnuTrimAfter.Click
        TrimVideo(False)
    End Sub

    ''' <summary>
    ''' Returns the first free path, trying the plain name and then numbered suffixes. For example,
    ''' if clip.mp4 and clip_2.mp4 both exist, the result is clip_3.mp4. The ext argument is
    ''' appended as given, so it needs its leading dot.
    ''' </summary>
    Private Shared Function UniqueVideoName(folder As String, name As String, ext As String) As String
        Dim candidate = Path.Combine(folder, name & ext)
        Dim n = 2
        Do While File.Exists(candidate)
            candidate = Path.Combine(folder, $"{name}_{n}{ext}")
            n += 1
        Loop
        Return candidate
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Makes up to 10 attempts, 200 ms apart. It returns True once the file is gone. It stops with
    ''' False if the user cancelled or if the call reported success but the file is still there.
    ''' Only a non-zero shell error leads to another try. After the last attempt, the result is
    ''' simply whether the file still exists.
    ''' </summary>
    Private Function RecycleFile(ByVal filePath As String) As Boolean
        For attempt = 1 To 10
            Dim op As New ShFileOpStruct
            op.hwnd = Me.Handle
            op.wFunc = &H3
            ' The shell API reads pFrom as a list of names ended by an extra null, so two
            ' terminators are appended.
            op.pFrom = filePath & vbNullChar & vbNullChar
            op.fFlags = &H4454

            Dim result = SHFileOperation(op)

            If Not File.Exists(filePath) Then Return True
            'User clicked Cancel in the confirmation dialog
            If op.fAnyOperationsAborted Then Return False
            If result = 0 Then Return False

            System.Threading.Thread.Sleep(200)
        Next
        Return Not File.Exists(filePath)
    End Function

    Private Sub mnuAutoUpdates_Click(sender As Object, e As EventArgs) Handles mnuAutoUpdates.Click
        ' The stored settings are reloaded and saved whole, so only AutoCheck changes and any
        ' other update settings are kept.
        Dim s = SettingsStore.LoadUpdateSettings()
        s.AutoCheck = mnuAutoUpdates.Checked
        SettingsStore.SaveUpdateSettings(s)
    End Sub

#End Region

#Region "OCR Debug"

    ''' <summary>Captures the latest OCR attempt for the debug window.</summary>
    Private Sub UpdateOcrDebugSnapshot(sourceBmp As Bitmap, rawText As String, matchedLine As String,
                                       ocrMs As Long?, sessTMs As Long?, sessTFound As Boolean)
        ' Any exception is swallowed, so a failed debug capture never reaches the OCR caller.
        Try
            ' The previous clone is released before it is replaced, and a fresh copy is taken, so
            ' the caller keeps ownership of sourceBmp.
            If lastCapturedBmp IsNot Nothing Then
                lastCapturedBmp.Dispose()
                lastCapturedBmp = Nothing
            End If
            If sourceBmp IsNot Nothing Then
                lastCapturedBmp = CType(sourceBmp.Clone(), Bitmap)
            End If
            lastOcrRawText = If(rawText, "")
            lastMatchedOcrLine = If(matchedLine, "")
            lastOcrReadAt = Date.Now
            lastOcrMs = ocrMs
            lastSessTMs = sessTMs
            lastSessTFound = sessTFound
            lastLoadedOffsetSeconds = videoOffsetSeconds

            ' The position is only recorded when media is loaded. For example, a player Time of
            ' 83500 ms gives 83.5 seconds.
            If mediaPlayer IsNot Nothing AndAlso mediaPlayer.Length > 0 Then
                lastVideoPositionSeconds = mediaPlayer.Time / 1000.0
            Else
                lastVideoPositionSeconds = Nothing
            End If

            If ocrInspector IsNot Nothing AndAlso Not ocrInspector.IsDisposed Then
                ocrInspector.UpdateData(lastCapturedBmp, lastOcrRawText, lastOcrMs, lastMatchedOcrLine, lastSessTMs, lastOcrReadAt, lastLoadedOffsetSeconds, lastVideoPositionSeconds)
            End If
        Catch
        End Try
    End Sub

    Private Sub ShowOcrInspector()
        ' The inspector is recreated after it has been closed. Setting Owner keeps it tied to the
        ' main window.
        If ocrInspector Is Nothing OrElse ocrInspector.IsDisposed Then
            ocrInspector = New frmOcrInspector()
            ocrInspector.Owner = Me
        End If
        ocrInspector.TopMost = Me.TopMost
        ' The position and offset are refreshed before showing, so a newly opened inspector shows
        ' current values and not those from the last OCR pass.
        If mediaPlayer IsNot Nothing AndAlso mediaPlayer.Length > 0 Then
            lastVideoPositionSeconds = mediaPlayer.Time / 1000.0
        Else
            lastVideoPositionSeconds = Nothing
        End If
        lastLoadedOffsetSeconds = videoOffsetSeconds
        ocrInspector.Show()
        ocrInspector.BringToFront()
        ocrInspector.UpdateData(lastCapturedBmp, lastOcrRawText, lastOcrMs, lastMatchedOcrLine, lastSessTMs, lastOcrReadAt, lastLoadedOffsetSeconds, lastVideoPositionSeconds)
    End Sub

#End Region

#Region "Telemetry"


    Private Sub mnuLoadTelemetry_Click(sender As Object, e As EventArgs) Handles mnuLoadTelemetry.Click
        Dim defaultDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "AIM Data")
        Using dlg As New OpenFileDialog()
            dlg.Filter = "AiM CSV Files|*.csv|All files|*.*"
            dlg.Title = "Select telemetry CSV (exported from RaceStudio)"
            If Directory.Exists(defaultDir) Then dlg.InitialDirectory = defaultDir
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                TryLoadTelemetryFromFile(dlg.FileName, True)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Callers passing showErrors False get no dialog on failure. On failure telemetryData is
    ''' cleared, so no earlier telemetry remains shown.
    ''' </summary>
    Private Sub TryLoadTelemetryFromFile(path As String, showErrors As Boolean)
        Try
            telemetryData = TelemetryData.LoadFromCsv(path)
            ' The CSV path is remembered in the current video's settings only when a video is
            ' open.
            If Not String.IsNullOrWhiteSpace(currentVideoPath) Then
                Dim s = SettingsStore.LoadVideoSettings(currentVideoPath)
                s.TelemetryCsvPath = path
                SettingsStore.SaveVideoSettings(currentVideoPath, s)
            End If
            If Not telemetryOverlayVisible Then
                ShowTelemetryOverlay()
            End If
            UpdateTelemetryMenuText()
        Catch ex As Exception
            telemetryData = Nothing
            UpdateTelemetryMenuText()
            If showErrors Then
                MessageBox.Show("Could not load telemetry CSV:" & vbCrLf & vbCrLf & ex.Message, "Telemetry Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes into the shared cached style and saves only when the value actually changes.
    ''' </summary>
    Private Sub RememberOverlayChoice(wanted As Boolean)
        Dim settings = CurrentOverlayStyle()
        If settings.ShowOnOpen = wanted Then Return

        settings.ShowOnOpen = wanted
        SettingsStore.SaveOverlaySettings(settings)

    End Sub

    Private Sub ShowTelemetryOverlay()
        If telemetryData Is Nothing Then Return
        ' The form and its three event handlers are set up only when the form is first created or
        ' has been disposed, so handlers are never attached twice.
        If telemetryOverlay Is Nothing OrElse telemetryOverlay.IsDisposed Then
            telemetryOverlay = New frmTelemetryOverlay()
            telemetryOverlay.Owner = Me
            AddHandler telemetryOverlay.DragCompleted, AddressOf OnTelemetryOverlayDragged
            AddHandler telemetryOverlay.ResizeCompleted, AddressOf OnTelemetryOverlayResized
            AddHandler telemetryOverlay.SettingsRequested, AddressOf ShowOverlaySettings
        End If
        telemetryOverlay.TopMost = Me.TopMost
        telemetryOverlay.Show()
        RaiseAssistant()
        telemetryOverlayVisible = True
        PositionTelemetryOverlay()
        UpdateTelemetryOverlay()
        UpdateTelemetryMenuText()
    End Sub

    Private Sub HideTelemetryOverlay()
        If telemetryOverlay IsNot Nothing AndAlso Not telemetryOverlay.IsDisposed Then
            telemetryOverlay.Hide()
        End If
        telemetryOverlayVisible = False
        UpdateTelemetryMenuText()
    End Sub

    Private Function CurrentOverlayStyle() As OverlaySettings
        ' The settings are loaded lazily and cached. Every caller gets the same instance, so
        ' changing it and then saving it persists the change.
        If overlayStyle Is Nothing Then overlayStyle = SettingsStore.LoadOverlaySettings()
        Return overlayStyle
    End Function

    Private Sub PositionTelemetryOverlay()
        If telemetryOverlay Is Nothing OrElse telemetryOverlay.IsDisposed Then Return
        If Not telemetryOverlayVisible OrElse videoView Is Nothing Then Return
        ' When the main window is minimized the overlay is hidden, but telemetryOverlayVisible
        ' stays True, so a later call shows it again.
        If Me.WindowState = FormWindowState.Minimized Then
            telemetryOverlay.Hide()
            Return
        End If
        If Not telemetryOverlay.Visible Then telemetryOverlay.Show() : RaiseAssistant()

        Dim vRect = videoView.RectangleToScreen(videoView.ClientRectangle)
        If vRect.Width <= 0 OrElse vRect.Height <= 0 Then Return

        Dim settings = CurrentOverlayStyle()
        telemetryOverlay.Style = settings

        Dim minW As Integer, maxW As Integer
        OverlayRenderer.WidthLimits(vRect.Width, vRect.Height, settings, telemetryData, minW, maxW)
        ' The limits computed by the renderer apply only to the Strip and Column layouts. Other
        ' layouts use the form's own MinWidth. MaxWidth is never allowed below the minimum.
        telemetryOverlay.MinimumWidth = If(settings.Layout = OverlayLayout.Strip OrElse settings.Layout = OverlayLayout.Column, minW, frmTelemetryOverlay.MinWidth)
        telemetryOverlay.MaxWidth = Math.Max(telemetryOverlay.MinimumWidth, maxW)

        ' ResolveBounds works relative to the video area, so the result is shifted by the video's
        ' screen origin.
        Dim local = OverlayRenderer.ResolveBounds(vRect.Width, vRect.Height, settings, telemetryOverlayFracX, telemetryOverlayFracY, telemetryData)
        telemetryOverlay.SetOverlayBounds(New Rectangle(vRect.Left + local.X, vRect.Top + local.Y, local.Width, local.Height))
    End Sub

    Private Sub UpdateTelemetryOverlay(Optional videoSecondsOverride As Double? = Nothing)
        If telemetryOverlay Is Nothing OrElse Not telemetryOverlayVisible OrElse telemetryData Is Nothing OrElse Not telemetryData.IsLoaded Then Return
        If mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Return

        ' When an override is passed it replaces the player's current time. Telemetry time is
        ' video time minus the offset. For example, 100 s of video with a 12.5 s offset reads
        ' telemetry at 87.5 s.
        Dim videoSeconds = If(videoSecondsOverride, mediaPlayer.Time / 1000.0)
        Dim tSec = videoSeconds - videoOffsetSeconds
        ' In trial mode, telemetry past 240 s is not shown. For example, tSec = 250 shows the
        ' limit notice and returns.
        If trialMode AndAlso tSec > 240.0 Then
            telemetryOverlay.SetTrialLimitReached(True)
            Return
        End If
        telemetryOverlay.SetTrialLimitReached(False)

        telemetryOverlay.ShowAt(telemetryData, tSec)

    End Sub

    Private Sub UpdateLapTicks()
        If lapTicks Is Nothing OrElse lapTicks.IsDisposed Then Return

        Dim marks As New List(Of Double)()
        Dim labels As New List(Of Integer)()

        ' Ticks need at least two lap starts and a non-zero offset. Otherwise the lists stay empty
        ' and any existing ticks are cleared.
        If telemetryData IsNot Nothing AndAlso telemetryData.LapStarts.Count > 1 AndAlso videoOffsetSeconds <> 0.0 Then
            If mediaPlayer IsNot Nothing AndAlso mediaPlayer.Length > 0 Then
                Dim videoLengthSec As Double = mediaPlayer.Length / 1000.0
                ' Index 0 gets no tick. For example, LapStarts(1) = 60 with a 15 s offset on a 300
                ' s video gives 75 / 300 = 0.25. Marks outside the open range 0 to 1 are dropped.
                For i As Integer = 1 To telemetryData.LapStarts.Count - 1
                    Dim videoSeconds = telemetryData.LapStarts(i) + videoOffsetSeconds
                    Dim frac = videoSeconds / videoLengthSec
                    If frac > 0.0 AndAlso frac < 1.0 Then
                        marks.Add(frac)
                        labels.Add(i)
                    End If
                Next
            End If
        End If

        Dim fastest As Integer = ReferenceLap.FindFastestLap(telemetryData)
        ' When called off the UI thread, the update is posted to the control's thread with
        ' BeginInvoke.
        If lapTicks.InvokeRequired Then
            lapTicks.BeginInvoke(Sub()
                                     lapTicks.FastestLap = fastest
                                     lapTicks.SetMarks(marks, labels)
                                 End Sub)
            Return
        End If
        lapTicks.FastestLap = fastest
        lapTicks.SetMarks(marks, labels)

    End Sub

    Private Sub lapTicks_MarkClicked(fraction As Double, lapNumber As Integer) Handles lapTicks.MarkClicked
        If mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then Exit Sub

        If mediaPlayer.IsPlaying Then
            mediaPlayer.Pause()
            btnPlayPause.Image = LoadIcon("play.png")
        End If

        ' The clicked fraction is scaled to milliseconds. For example, 0.25 of a 300000 ms video
        ' is 75000 ms.
        Dim target As Long = CLng(fraction * mediaPlayer.Length)
        ShowScrubPosition(target)
        RequestSeek(target)
        PerformPendingSeek()

        ' updatingSlider is raised while the slider is moved from code. Finally clears it even if
        ' setting Value throws. The value is clamped to the slider's range.
        updatingSlider = True
        Try
            tbarVidPos.Value = Math.Max(tbarVidPos.Minimum, Math.Min(tbarVidPos.Maximum, CInt(fraction * tbarVidPos.Maximum)))
        Finally
            updatingSlider = False
        End Try

    End Sub

    Private Sub UpdateTelemetryMenuText()
        If telemetryData IsNot Nothing AndAlso telemetryData.IsLoaded Then
            mnuLoadTelemetry.Text = "Load Different Telemetry CSV..."
        Else
            mnuLoadTelemetry.Text = "Load Telemetry CSV..."
        End If
        mnuToggleTelemetry.Text = If(telemetryOverlayVisible, "Hide Telemetry Overlay", "Show Telemetry Overlay")
        ' The button icon and tooltip describe the action a click will take, so they invert the
        ' visible state.
        btnToggleTelemetry.Image = LoadIcon(If(telemetryOverlayVisible, "telemetry-off.png", "telemetry.png"))
        tip.SetToolTip(btnToggleTelemetry, If(telemetryOverlayVisible, "Hide telemetry overlay", "Show telemetry overlay"))
    End Sub

    Private Sub OnTelemetryOverlayDragged(finalScreenLocation As Point)
        If videoView Is Nothing Then Return
        Dim vRect = videoView.RectangleToScreen(videoView.ClientRectangle)
        If vRect.Width <= 0 OrElse vRect.Height <= 0 Then Return
        ' The drop point becomes a fraction of the video area. For example, a video at left 100
        ' with width 800 and a drop at x 500 gives 0.5. Clamping to 0–0.95 keeps the overlay
        ' origin inside the video.
        Dim fx = CDbl(finalScreenLocation.X - vRect.Left) / CDbl(vRect.Width)
        Dim fy = CDbl(finalScreenLocation.Y - vRect.Top) / CDbl(vRect.Height)
        fx = Math.Max(0.0, Math.Min(0.95, fx))
        fy = Math.Max(0.0, Math.Min(0.95, fy))
        telemetryOverlayFracX = fx
        telemetryOverlayFracY = fy
        ' Switching the anchor to Custom and saving makes the next PositionTelemetryOverlay place
        ' the overlay from the stored fractions.
        CurrentOverlayStyle.Anchor = OverlayAnchor.Custom
        SettingsStore.SaveOverlaySettings(CurrentOverlayStyle)
        PositionTelemetryOverlay()
    End Sub

    'Is a setting (for size)
    Private Sub OnTelemetryOverlayResized(finalBounds As Rectangle)
        If videoView Is Nothing Then Return
        Dim vRect = videoView.RectangleToScreen(videoView.ClientRectangle)
        If vRect.Width <= 0 OrElse vRect.Height <= 0 Then Return

        Dim settings = CurrentOverlayStyle()
        ' The new size is stored per layout as a value computed by the renderer from the final
        ' bounds and the video size.
        settings.SetLayoutSize(settings.Layout, OverlayRenderer.SizePercentFor(finalBounds, vRect.Width, vRect.Height, settings))

        ' The position is recaptured as well, because the resized bounds can have a new top-left
        ' corner.
        telemetryOverlayFracX = Math.Max(0.0, Math.Min(0.95, CDbl(finalBounds.X - vRect.Left) / CDbl(vRect.Width)))
        telemetryOverlayFracY = Math.Max(0.0, Math.Min(0.95, CDbl(finalBounds.Y - vRect.Top) / CDbl(vRect.Height)))
        settings.Anchor = OverlayAnchor.Custom

        SettingsStore.SaveOverlaySettings(settings)
        PositionTelemetryOverlay()
    End Sub

    Private Sub mnuOverlaySettings_Click(sender As Object, e As EventArgs) Handles mnuOverlaySettings.Click
        ShowOverlaySettings()
    End Sub

#End Region

End Class
