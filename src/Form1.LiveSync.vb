Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Async Sub captureTimer_Tick(sender As Object, e As EventArgs) Handles captureTimer.Tick
        ' Reads the session time from the Race Studio window by OCR and seeks the linked
        ' local video to it. Once the time has been found, later ticks read only the
        ' tracked sub-region around it.

        ' Prevent overlapping ticks - if the previous OCR cycle is still running, skip this one
        If isProcessingTimer OrElse Not videoReady OrElse ocrReader Is Nothing Then Exit Sub

        ' Need either a locked-on capture region, or a running Race Studio to capture from
        If captureRegion = Rectangle.Empty AndAlso Not raceStudio.IsRunning() Then Exit Sub

        ' Set only after the cheap early exits. The Finally block clears it on every path,
        ' exceptions included, so a failed cycle never stops later ticks.
        isProcessingTimer = True
        Dim ocrResult As OcrReading = Nothing
        Try
            Dim region = CurrentCaptureRegion()
            If region.Width <= 0 OrElse region.Height <= 0 Then Exit Sub

            ' The tuning the full-region read uses this tick.
            Dim searchMode = SearchModeFor(region)

            ' Read only the tracked time sub-region when one is known.
            If trackedRegion <> Rectangle.Empty Then
                ocrResult = Await ReadRegionAsync(trackedRegion, OcrMode.Tracked)
                ' Other handlers can run on the UI thread during the await, so state is checked
                ' again after each OCR call.
                If captureBlocked Then Exit Sub
                If ocrResult Is Nothing Then Exit Sub

                If Not ocrResult.Found Then
                    ' The tracked region no longer shows the time: drop it and fall back
                    ' to a full-region read.
                    ocrResult.Dispose()
                    ocrResult = Nothing
                    trackedRegion = Rectangle.Empty
                    ' A new region means the cached fingerprint describes a different image.
                    ' Clearing it forces a real OCR next time instead of a skip.
                    lastImageFingerprint = 0
                End If
            End If

            If ocrResult Is Nothing Then
                ocrResult = Await ReadRegionAsync(region, searchMode)
                If captureBlocked Then Exit Sub
                If ocrResult Is Nothing Then Exit Sub

                If ocrResult.Found AndAlso ocrResult.AnchorRegion.HasValue Then
                    ' Found the time - track its sub-region from now on.
                    trackedRegion = ocrResult.AnchorRegion.Value
                    lastImageFingerprint = 0
                End If
            End If

            ' The timer may have been stopped while OCR ran. Its result must not update the status
            ' or seek the video after that.
            If Not captureTimer.Enabled Then Exit Sub

            UpdateOcrDebugSnapshot(ocrResult.ProcessedImage, ocrResult.RawText, ocrResult.MatchedLine,
                                   ocrResult.ElapsedMs, ocrResult.TimeMs, ocrResult.Found)

            If Not ocrResult.Found Then
                ' No readable timer this tick.
                SafeUpdateStatusLabel(lblStatus, "No session time", Color.OrangeRed, Color.Black)
                Exit Sub
            End If

            Dim decision = sessionFilter.Evaluate(ocrResult.TimeMs.Value, ocrResult.Confidence)
            Select Case decision

                Case ReadingDecision.NeedsConfirmation
                    ' This reading conflicts with the live sequence. Drop the cached
                    ' fingerprint so the next tick re-OCRs this screen instead of skipping.
                    lastImageFingerprint = 0
                    SafeUpdateStatusLabel(lblStatus, "Verifying...", Color.Goldenrod, Color.Black)

                Case ReadingDecision.Accept
                    ' The session time is reliable: seek the linked local video to it.
                    Dim elapsedSeconds = ocrResult.TimeMs.Value / 1000.0
                    ' Readings past 240 s, for example 245000 ms, leave the video where it is in
                    ' trial mode.
                    If trialMode AndAlso elapsedSeconds > 240 Then
                        SafeUpdateStatusLabel(lblStatus, "RS: Trial limit", Color.Green, Color.White)
                    Else
                        ' For example, 83450 ms is 83.45 s. With a 1.5 s offset, the video seeks
                        ' to 84.95 s.
                        SeekVideoToSeconds(elapsedSeconds + videoOffsetSeconds)
                        SafeUpdateStatusLabel(lblStatus, $"RS: {elapsedSeconds:F2}s", Color.Green, Color.White)
                    End If
            End Select

        Catch ex As Exception
            ' An exception escaping an Async Sub would be raised on the UI context, so every error
            ' ends as a status text.
            SafeUpdateStatusLabel(lblStatus, "Error", Color.Red, Color.White)
        Finally
            If ocrResult IsNot Nothing Then ocrResult.Dispose()
            isProcessingTimer = False
        End Try
    End Sub

    Private Async Sub mnuToggleTelemetry_Click(sender As Object, e As EventArgs) Handles mnuToggleTelemetry.Click
        If telemetryOverlayVisible Then
            ' Toggle off
            HideTelemetryOverlay()
            RememberOverlayChoice(False)
        ElseIf telemetryData IsNot Nothing Then
            ' Toggle on with the loaded telemetry
            ShowTelemetryOverlay()
            RememberOverlayChoice(True)
        ElseIf XrkReader.IsAvailable Then
            ' No telemetry for this video yet - load it now, then show it.
            Dim found = Await EnsureTelemetryAsync(True)
            If found Then
                ShowTelemetryOverlay()
                RememberOverlayChoice(True)
            Else
                ShowVideoStatus("No telemetry for this video", 3000)
            End If
        Else
            ' XRK reading unavailable: fall back to the manual picker.
            mnuLoadTelemetry.PerformClick()
        End If
    End Sub

    Private Async Function RunExportAsync(opts As OverlayExporter.Options) As Task
        exportInProgress = True
        Dim cts As New Threading.CancellationTokenSource()
        Dim errorMessage As String = Nothing
        Dim heading = If(opts.IncludeOverlay, "Exporting video with overlay", "Exporting video")
        Using progress As New frmExportProgress(heading)
            AddHandler progress.CancelRequested, Sub() cts.Cancel()
            ' Sit the progress window above the main window.
            progress.TopMost = TopMost
            WindowPlacement.ShowOver(progress, Me)
            ' Progress(Of T) posts to the context it was created on, here the UI thread, so the
            ' dialog is updated safely.
            Dim tickProgress = New Progress(Of Double)(Sub(percent) progress.SetProgress(percent))
            Try
                errorMessage = Await OverlayExporter.ExportAsync(opts, tickProgress, cts.Token)
            Catch ex As Exception
                errorMessage = ex.Message
            End Try
            progress.Close()
        End Using
        exportInProgress = False
        If errorMessage Is Nothing Then
            Dim topmosted = TopMost
            Using done As New frmExportDone(opts.OutputPath, opts.DurationSeconds)
                ' Sit the done dialog above the main window.
                done.TopMost = topmosted
                done.ShowDialog(Me)
            End Using
            ' Re-raise the main window after the dialog closes.
            If topmosted Then
                TopMost = True
                ReassertTopMost()
            End If
        ElseIf errorMessage <> "Cancelled." Then
            MessageBox.Show("The export failed:" & vbCrLf & vbCrLf & errorMessage,
                            ExportTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Function

    ' Shows the settings dialog's working style on the overlay while it is open.
    Private Sub PreviewOverlayStyle(updated As OverlaySettings)
        overlayStyle = updated
        PositionTelemetryOverlay()
        UpdateTelemetryOverlay(Nothing)
    End Sub

    Private Async Sub ShowOverlaySettings()
        ' This is a snapshot of the style before editing. The dialog gets its own clone, so
        ' previews can't alter the snapshot. Cancel restores it, and the channel comparison uses
        ' it.
        Dim workingStyle = CurrentOverlayStyle().Clone()
        Dim channelsChanged = False
        ' Show the overlay while the dialog is open so style changes can be previewed;
        ' it is hidden again afterwards if it was hidden before.
        Dim wasVisible = telemetryOverlayVisible
        If Not wasVisible AndAlso telemetryData IsNot Nothing Then ShowTelemetryOverlay()
        Using dlg As New frmOverlaySettings(workingStyle.Clone(), telemetryData, AddressOf ChooseReferenceLapAsync)
            AddHandler dlg.StyleChanged, AddressOf PreviewOverlayStyle
            dlg.TopMost = TopMost
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                overlayStyle = dlg.Result
                ' A non-custom anchor drops any custom overlay position.
                If overlayStyle.Anchor <> OverlayAnchor.Custom Then
                    telemetryOverlayFracX = Nothing
                    telemetryOverlayFracY = Nothing
                End If
                SettingsStore.SaveOverlaySettings(overlayStyle)
                channelsChanged = Not overlayStyle.Channels.SameAs(workingStyle.Channels)
            Else
                overlayStyle = workingStyle
            End If
        End Using
        If channelsChanged Then
            ' Channel selection changed - re-extract the telemetry channels from the current XRK.
            Await ReloadTelemetryAsync()
        End If
        ' Re-apply the overlay position and redraw it with the chosen style.
        PositionTelemetryOverlay()
        UpdateTelemetryOverlay(Nothing)
        If Not wasVisible Then HideTelemetryOverlay()
    End Sub

    ''' <summary>
    ''' Re-extracts the telemetry from the current XRK/XRZ source with the selected
    ''' channels and refreshes the lap ticks, the overlay and the delta computation.
    ''' </summary>
    Private Async Function ReloadTelemetryAsync() As Task
        If telemetryData Is Nothing Then Exit Function
        ' Captured before the await so the background extraction reads a fixed path.
        Dim sourcePath = telemetryData.SourcePath
        Select Case IO.Path.GetExtension(sourcePath).ToLowerInvariant()
            Case ".xrk", ".xrz"
                ShowVideoStatus("Applying channel choices...", 4000)
                ' Cloned so the pool thread works on a copy the UI can't change mid-extract.
                Dim channels = CurrentOverlayStyle().Channels.Clone()
                ' Re-extract the telemetry channels on the thread pool so the UI stays
                ' responsive during the rebuild.
                Dim loaded = Await Task.Run(Function() XrkReader.ReadTelemetry(sourcePath, channels))
                ' A failed extract returns Nothing and keeps the telemetry already loaded.
                If loaded IsNot Nothing Then
                    telemetryData = loaded
                    UpdateLapTicks()
                    PositionTelemetryOverlay()
                    UpdateTelemetryOverlay(Nothing)
                    StartDeltaComputation()
                End If
        End Select
    End Function

    Private Async Sub ShowRecordingTimeWhenKnown()
        ' Captured so each wait can tell whether another video was opened meanwhile.
        Dim sourcePath = currentVideoPath

        Try
            ' Wait for the embedded recording time to be read
            Await EmbeddedTimeAsync()

            ' Waits at most 50 × 100 ms, about 5 s, for the player to report a length, then goes
            ' on regardless.
            For attempt As Integer = 1 To 50
                If mediaPlayer.Length > 0 OrElse sourcePath <> currentVideoPath Then Exit For
                Await Task.Delay(100)
            Next

            ' The user switched videos during the waits. Don't label the new one with the old
            ' start time.
            If sourcePath <> currentVideoPath Then Exit Sub
            Dim started = VideoRecordedStart()
            If started.HasValue Then Me.Text = "TalvaLin - " & started.Value.ToString("yyyy, MMM dd h:mm tt")
        Catch
            ' The title keeps its plain text - just no recorded start time.
        End Try
    End Sub
End Class
