Imports System.IO
Imports System.Threading
Imports TalvaLin.SettingsStore

Partial Public Class Form1
    Inherits Form

    ' Trims the open video at the playhead with ffmpeg. Cutting the start moves the cut to a
    ' key frame first. After the confirmation the trimmed copy either takes the original's
    ' place, with the original sent to the Recycle Bin, or is saved beside it. The video's
    ' sync settings and file dates are carried over to the copy, and it is reopened at the
    ' same point.
    Private Async Sub TrimVideo(cutStart As Boolean)
        If exportInProgress Then Return
        ' Length and Time are in milliseconds, and a length of zero or less means nothing is
        ' loaded.
        If String.IsNullOrEmpty(currentVideoPath) OrElse mediaPlayer Is Nothing OrElse mediaPlayer.Length <= 0 Then
            MessageBox.Show("Open a video first.", TrimTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If OverlayExporter.FindFfmpeg() Is Nothing Then
            MessageBox.Show("Trimming needs ffmpeg, which wasn't found." & vbCrLf & vbCrLf &
                            "Put ffmpeg.exe in an ""ffmpeg"" folder next to TalvaLin, or add it to your PATH.",
                            TrimTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The player is paused and the file noted now. If another video gets opened while
        ' waiting, the trim is dropped.
        If mediaPlayer.IsPlaying Then TogglePlayPause()
        Dim sourcePath = currentVideoPath
        Dim sourceLength = mediaPlayer.Length / 1000
        Dim playheadSeconds = mediaPlayer.Time / 1000

        ' Where the trimmed file starts and ends, in seconds of the original file.
        Dim trimTo As Double = 0.0
        Dim trimEnd = sourceLength

        If cutStart Then
            ' At least one second must be cut from the start.
            If playheadSeconds < 1 Then
                MessageBox.Show("Move the video to where you want it to start, then choose this again.",
                                TrimTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The start is moved to a key frame, which is searched for on a worker thread.
            ShowVideoStatus("Finding the cut point...", 2000)
            trimTo = Await Task.Run(Function() OverlayExporter.KeyframeAtOrBefore(sourcePath, playheadSeconds))
            ' The search ran without blocking the window, so another video may have been opened
            ' meanwhile.
            If sourcePath <> currentVideoPath Then Return
            ' A key frame under half a second means the cut would land at the start, leaving
            ' nothing to remove.
            If trimTo < 0.5 Then
                MessageBox.Show("There's nothing to cut off before here: the nearest point a quick trim can start at is the very beginning.",
                                TrimTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        Else
            ' At least one second must be cut from the end.
            If sourceLength - playheadSeconds < 1 Then
                MessageBox.Show("Move the video to where you want it to end, then choose this again.",
                                TrimTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            trimEnd = playheadSeconds
        End If

        Dim sourceBytes = New FileInfo(sourcePath).Length
        ' The size kept is estimated by the share of time kept, e.g. 2,000 MB over 600 s with 150
        ' s kept gives 500 MB.
        Dim keepBytes As Long = CLng(sourceBytes * (trimEnd - trimTo) / sourceLength)

        ' The copy is written beside the original, so the drive needs room for the part that's
        ' kept plus a 200 MB margin. A drive that can't be asked doesn't stop the trim.
        Dim drive As DriveInfo
        Try
            drive = New DriveInfo(Path.GetPathRoot(Path.GetFullPath(sourcePath)))
            If drive.AvailableFreeSpace < keepBytes + &HC800000L Then
                MessageBox.Show($"There isn't enough free space on {drive.Name}. Trimming needs about {frmTrimConfirm.FormatBytes(keepBytes)} free while it works.",
                                TrimTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        Catch ex As Exception
        End Try

        ' Yes replaces the original, No keeps it and saves the trimmed copy beside it.
        Dim answer As DialogResult
        Using confirm As New frmTrimConfirm(cutStart, trimTo, trimEnd, sourceLength, playheadSeconds,
                                            sourceBytes - keepBytes, videoOffsetSeconds <> 0)
            confirm.TopMost = Me.TopMost
            answer = confirm.ShowDialog(Me)
        End Using
        ' Closing or cancelling the dialog ends the trim before anything is changed.
        If answer <> DialogResult.Yes AndAlso answer <> DialogResult.No Then Return
        Dim replaceOriginal As Boolean = (answer = DialogResult.Yes)
        ' The dialog was modal but other code could still have opened a video.
        If sourcePath <> currentVideoPath Then Return

        ' Syncing stops while the file is replaced.
        If captureTimer.Enabled Then
            ' The timer is not restarted after the trim.
            captureTimer.Stop()
            btnToggleSync.Image = LoadIcon("sync.png")
        End If

        Dim folder As String = Path.GetDirectoryName(sourcePath)
        Dim baseName As String = Path.GetFileNameWithoutExtension(sourcePath)
        Dim extension As String = Path.GetExtension(sourcePath)
        Dim stagedPath As String = Path.Combine(folder, baseName & "_trimming" & extension)

        ' The recording start time embedded in the original, moved on by the part cut off.
        Await EmbeddedTimeAsync()
        Dim embeddedStart = VideoRecordedStart()

        Dim keepSettings = LoadVideoSettings(sourcePath)
        ' An offset of zero stays zero. Any other offset shifts by the part cut off the start,
        ' e.g. 30 s with 12 s cut becomes 18 s.
        If keepSettings.OffsetSeconds <> 0 Then keepSettings.OffsetSeconds -= trimTo
        If embeddedStart.HasValue Then keepSettings.RecordingStart = embeddedStart.Value.AddSeconds(trimTo)

        ' The original's file dates, given to the trimmed copy afterwards.
        Dim keepInfo = New FileInfo(sourcePath)
        Dim sourceCreationTime = keepInfo.CreationTime
        Dim sourceLastWriteTime = keepInfo.LastWriteTime

        ' Where to pick up in the trimmed file.
        Dim resumeAt As Double = Math.Max(0, playheadSeconds - trimTo)

        exportInProgress = True
        Dim exportError As String = Nothing
        Dim cts As New CancellationTokenSource()
        Using progress As New frmExportProgress("Trimming video")
            AddHandler progress.CancelRequested, Sub() cts.Cancel()
            progress.TopMost = Me.TopMost
            WindowPlacement.ShowOver(progress, Me)
            Dim reportProgress = New Progress(Of Double)(
                Sub(value)
                    ' Values below 2 are a fraction done, shown as a percentage held at 99 or less
                    ' until the window closes. Larger values are read as seconds reached, e.g.
                    ' 0.42 shows 42%, 95.5 shows "00:01:35.50".
                    If value < 2 Then
                        progress.SetProgress(Math.Min(0.99, Math.Max(0, value)))
                    Else
                        Dim so = TimeSpan.FromSeconds(value)
                        ' The "hh" format wraps at 24 hours, so from a day on the whole hours are
                        ' written out, e.g. 26.5 hours gives "26:30:00.00".
                        progress.SetResultsLine(If(so.TotalHours < 24,
                                                   so.ToString("hh\:mm\:ss\.ff"),
                                                   CInt(Math.Floor(so.TotalHours)) & so.ToString("\:mm\:ss\.ff")))
                        progress.SetProgress(0.99)
                    End If
                End Sub)
            Try
                exportError = Await OverlayExporter.TrimCopyAsync(sourcePath, stagedPath, trimTo, trimEnd, reportProgress, cts.Token)
            Catch ex As Exception
                exportError = ex.Message
            End Try
            progress.Close()
        End Using
        exportInProgress = False

        If exportError IsNot Nothing Then
            ' Cancelling is reported by this exact text and needs no message.
            If exportError = "Cancelled." Then Return
            MessageBox.Show("The video couldn't be trimmed, and hasn't been changed:" & vbCrLf & vbCrLf & exportError,
                            TrimTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            File.SetCreationTime(stagedPath, sourceCreationTime)
            ' Cutting the end moves the last write time back by the part removed, e.g. a 600 s
            ' video ended at 450 s is dated 150 s earlier. Cutting the start leaves it as it was.
            File.SetLastWriteTime(stagedPath, sourceLastWriteTime.AddSeconds(trimEnd - sourceLength))
        Catch ex As Exception
        End Try

        ' Replacing: the original goes to the Recycle Bin and the trimmed copy takes its name.
        ' If the original can't be recycled, or when keeping it, the copy gets a new name.
        Dim newPath As String = stagedPath
        Dim savedAs As String = Nothing
        Try
            If replaceOriginal Then
                ' The player is stopped so it no longer has the original open while that file is
                ' recycled.
                mediaPlayer.Stop()
                If RecycleFile(sourcePath) Then
                    File.Move(stagedPath, sourcePath)
                    newPath = sourcePath
                Else
                    Dim uniquePath = UniqueVideoName(folder, baseName & "_trimmed", extension)
                    File.Move(stagedPath, uniquePath)
                    newPath = uniquePath
                    savedAs = $"The original was kept, so the trimmed video was saved as {Path.GetFileName(newPath)}."
                End If
            Else
                Dim uniquePath = UniqueVideoName(folder, baseName & "_trimmed", extension)
                File.Move(stagedPath, uniquePath)
                newPath = uniquePath
            End If
        Catch ex As Exception
            savedAs = $"The trimmed video was made, but couldn't be renamed: it's {Path.GetFileName(newPath)}." & vbCrLf & ex.Message
        End Try

        ' The settings go to whichever name the copy ended up under.
        SaveVideoSettings(newPath, keepSettings)

        OpenVideoFile(newPath)

        ' Waits up to 5 s (50 × 100 ms) for the reopened video to load, then goes on either way.
        For tries As Integer = 1 To 50
            If videoReady AndAlso mediaPlayer.Length > 0 Then Exit For
            Await Task.Delay(100)
        Next

        ' The seek is skipped if a different video is open by now.
        If currentVideoPath = newPath AndAlso Not raceStudio.IsRunning() Then
            SeekVideoToSeconds(resumeAt)
        End If

        If savedAs IsNot Nothing Then
            MessageBox.Show(savedAs, TrimTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ShowVideoStatus($"Trimmed: {frmTrimConfirm.FormatBytes(sourceBytes - keepBytes)} saved", 4000)
        End If
    End Sub

    ' Ten seconds after the window is shown the map keys are refreshed, then updates are
    ' checked for if automatic checks are on and the last check is older than CheckInterval.
    Private Async Sub CheckForUpdatesSoonAfterShown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' The menu tick is set before the delay, so it shows correctly straight away.
            mnuAutoUpdates.Checked = LoadUpdateSettings().AutoCheck
            Await Task.Delay(10000)
            Await SatelliteTiles.RefreshKeysAsync(False)
            Dim settings As UpdateSettings = LoadUpdateSettings()
            If Not settings.AutoCheck Then Return
            ' With no earlier check recorded, the check always runs.
            If settings.LastCheckUtc.HasValue AndAlso DateTime.UtcNow - settings.LastCheckUtc.Value < CheckInterval Then Return
            Await RunUpdateCheckAsync(manual:=False)
        Catch ex As Exception
        End Try
    End Sub

    ' A check asked for from the menu always gives an answer.
    Private Async Sub mnuCheckUpdates_Click(sender As Object, e As EventArgs) Handles mnuCheckUpdates.Click
        Await RunUpdateCheckAsync(manual:=True)
    End Sub

    Private Async Function RunUpdateCheckAsync(manual As Boolean) As Task
        ' Only one check runs at a time. A menu click during the automatic check returns without
        ' an answer.
        If updateCheckRunning Then Return
        updateCheckRunning = True
        Try
            Dim result As UpdateResult = Await UpdateChecker.CheckAsync()
            Dim settings As UpdateSettings = LoadUpdateSettings()
            ' A failed check records no time, so the automatic check tries again at the next
            ' start-up.
            If result.Status <> UpdateStatus.Failed Then
                settings.LastCheckUtc = DateTime.UtcNow
                SaveUpdateSettings(settings)
            End If

            Select Case result.Status
                Case UpdateStatus.Failed
                    If manual Then MessageBox.Show(Me, "TalvaLin couldn't check for updates. Are you connected to the internet?" & vbCrLf & vbCrLf &
                                                   "You can also look at https://downloads.example/download.html",
                                                   "Check for updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case UpdateStatus.UpToDate
                    If manual Then MessageBox.Show(Me, $"You have the newest version of TalvaLin ({UpdateChecker.CurrentVersion()}).",
                                                   "Check for updates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case UpdateStatus.Newer
                    ' A skipped version stays skipped for the automatic check; a manual check
                    ' always shows it.
                    If Not manual AndAlso String.Equals(settings.SkippedVersion, result.Info.Version, StringComparison.OrdinalIgnoreCase) Then Return
                    Using dlg As New frmUpdateAvailable(UpdateChecker.CurrentVersion(), result.Info)
                        dlg.TopMost = Me.TopMost
                        Select Case dlg.ShowDialog(Me)
                            Case DialogResult.Yes
                                ExternalLinks.Open(UpdateChecker.SafeDownloadUrl(result.Info))
                            Case DialogResult.No
                                ' No is taken as skipping this version.
                                settings.SkippedVersion = result.Info.Version
                                SaveUpdateSettings(settings)
                        End Select
                    End Using
            End Select
        Finally
            ' Cleared even when the check or the dialog throws, so later checks aren't blocked.
            updateCheckRunning = False
        End Try
    End Function

End Class
