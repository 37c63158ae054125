' Links the open video to a recorded session and loads that session's telemetry for the overlay,
' either on request or quietly after a video opens. EnsureTelemetryAsync is the central loader. It
' reuses telemetry that is already loaded, reads the session path from the per-video settings, can
' prompt for a link, parses the file off the UI thread through ReadSessionTelemetry, and applies
' the result only if the same video is still open. ComputeDeltaAsync builds a delta trace and
' caches a reference session in referenceSessionData. The Shown handlers open any startup video,
' restore the window, check the licence once and start background indexing after a delay.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Tesseract
Imports LibVLCSharp.Shared
Imports LibVLCSharp.WinForms

Partial Public Class Form1
    Inherits Form

    Private Async Sub mnuLinkSession_Click(sender As Object, e As EventArgs) Handles mnuLinkSession.Click
        If String.IsNullOrEmpty(currentVideoPath) Then
            MessageBox.Show("Open a video first.", "Link video to session", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' LinkVideoToSessionAsync returns Nothing when no session is linked; after a link, the
        ' reload drops telemetry whose source no longer matches the new session file.
        Dim linkedSession As SessionInfo = Await LinkVideoToSessionAsync(True)

        If linkedSession IsNot Nothing Then
            ShowVideoStatus($"Linked to {linkedSession.StartTime:d MMM yyyy h:mm tt}", 3000)
            Await ReloadTelemetryIfLinkChangedAsync()
        End If
    End Sub

    Private Async Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Not String.IsNullOrWhiteSpace(strStartupVideoPath) Then
            OpenVideoFile(strStartupVideoPath)
            ' Cleared after use, so a later run of this handler does not reopen the startup video.
            strStartupVideoPath = Nothing
        End If
        RestoreWindowSettings()
        ' The video above showed the overlay before the saved overlay place was read.
        PositionTelemetryOverlay()
        PositionControlsTogglePic()

        ' The flag limits the licence check and the toast controls to the first pass through this
        ' handler.
        If Not startupLicenceChecked Then
            startupLicenceChecked = True
            Dim licensed As Boolean = Await LicenseManager.EnsureLicensedAsync(Me, True)
            trialMode = Not licensed
            If trialMode Then
                lblStatus.Text = "Trial Mode"
                lblStatus.BackColor = Color.FromArgb(255, 193, 7)
                lblStatus.ForeColor = Color.Black
            Else
                lblStatus.Text = "Licensed"
                lblStatus.BackColor = Color.FromArgb(76, 175, 80)
                lblStatus.ForeColor = Color.White
            End If
            CreateToastControls()
        End If
    End Sub

    Private Async Sub mnuHelp_Click(sender As Object, e As EventArgs) Handles mnuHelp.Click
        Await ExternalLinks.OpenHelpPageAsync()
    End Sub

    Private Async Function ComputeDeltaAsync() As Task
        Dim telemetry As TelemetryData = telemetryData
        ' Without loaded telemetry and an open video there is nothing to compute a delta against.
        If telemetry Is Nothing OrElse Not telemetry.IsLoaded OrElse String.IsNullOrEmpty(currentVideoPath) Then Exit Function

        Dim syncSettings = SettingsStore.LoadVideoSettings(currentVideoPath)
        Dim refMode As Integer = syncSettings.ReferenceMode
        Dim refLapNumber As Integer = syncSettings.ReferenceLapNumber
        Dim refSessionPath As String = syncSettings.ReferenceSessionFile
        Dim refSessionData As TelemetryData = Nothing

        ' Only mode 2 reads a separate reference session file; every other mode passes Nothing as
        ' the reference session.
        If refMode = 2 AndAlso Not String.IsNullOrWhiteSpace(refSessionPath) AndAlso IO.File.Exists(refSessionPath) Then
            ' Reuses the cached reference session when the paths match, ignoring case; a different
            ' path is read again and replaces the cache.
            If referenceSessionData IsNot Nothing AndAlso String.Equals(referenceSessionData.SourcePath, refSessionPath, StringComparison.OrdinalIgnoreCase) Then
                refSessionData = referenceSessionData
            Else
                refSessionData = Await Task.Run(Function() ReadSessionTelemetry(refSessionPath, Nothing))
                referenceSessionData = refSessionData
            End If
        End If

        Dim trace = Await Task.Run(Function() DeltaCalculator.CalculateDelta(telemetry, refMode, refLapNumber, refSessionData))
        ' telemetryData may have been replaced during the awaits; the trace is attached only to
        ' the object it was computed from, otherwise it is discarded.
        If ReferenceEquals(telemetry, telemetryData) Then
            telemetry.Delta = trace
            PositionTelemetryOverlay()
            UpdateTelemetryOverlay(Nothing)
        End If
    End Function

    Private Async Sub StartIndexingSoonAfterShown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Starts indexing five seconds after the form appears; exceptions are swallowed
            ' because this Async Sub has no caller to report them to.
            Await Task.Delay(5000)
            StartBackgroundIndexing()
        Catch
        End Try
    End Sub

    Private Async Sub LoadLinkedTelemetryQuietly()
        Try
            ' allowPrompt:=False means the link dialog never opens here; the overlay is shown only
            ' when the style asks for it on open.
            Dim hasTelemetry As Boolean = Await EnsureTelemetryAsync(allowPrompt:=False)
            If hasTelemetry Then
                If CurrentOverlayStyle().ShowOnOpen AndAlso Not telemetryOverlayVisible Then
                    ShowTelemetryOverlay()
                End If
            ElseIf telemetryOverlayVisible Then
                HideTelemetryOverlay()
            End If
        Catch
        End Try
    End Sub

    Private Async Function ReloadTelemetryIfLinkChangedAsync() As Task
        Dim syncSettings = SettingsStore.LoadVideoSettings(currentVideoPath)
        ' Clearing mismatched telemetry makes EnsureTelemetryAsync reread the file instead of
        ' returning early at its first check.
        If telemetryData IsNot Nothing AndAlso
                Not String.Equals(telemetryData.SourcePath, syncSettings.SessionFilePath, StringComparison.OrdinalIgnoreCase) Then
            telemetryData = Nothing
        End If

        Await EnsureTelemetryAsync(False)
    End Function

    ' A session's telemetry: a Race Studio CSV export, as the session finders list them too, or an
    ' AiM log through the AiM reader. A CSV that can't be read gives Nothing, as the reader does.
    Private Shared Function ReadSessionTelemetry(path As String, channels As ChannelMapping) As TelemetryData
        ' Any extension other than .csv goes to XrkReader with the channel mapping; the CSV path
        ' does not use channels.
        If Not IO.Path.GetExtension(path).Equals(".csv", StringComparison.OrdinalIgnoreCase) Then
            Return XrkReader.ReadTelemetry(path, channels)
        End If
        Try
            Return TelemetryData.LoadFromCsv(path)
        Catch
            Return Nothing
        End Try
    End Function

    Private Async Function EnsureTelemetryAsync(allowPrompt As Boolean) As Task(Of Boolean)
        If telemetryData IsNot Nothing AndAlso telemetryData.IsLoaded Then Return True
        ' XrkReader.IsAvailable is required even when the linked file is a CSV.
        If String.IsNullOrEmpty(currentVideoPath) OrElse Not XrkReader.IsAvailable Then Return False

        ' Captured so that a video switch during the awaits below can be detected.
        Dim videoPath As String = currentVideoPath
        Dim syncSettings = SettingsStore.LoadVideoSettings(videoPath)
        Dim strFile As String = syncSettings.SessionFilePath

        If String.IsNullOrWhiteSpace(strFile) OrElse Not File.Exists(strFile) Then
            If Not allowPrompt Then
                Return False
            End If

            Dim linkedSession As SessionInfo = Await LinkVideoToSessionAsync(True)
            If linkedSession Is Nothing Then Return False

            strFile = linkedSession.SourcePath
        End If

        ShowVideoStatus("Loading telemetry...", 4000)

        Dim prevStatusText As String = lblStatus.Text
        Dim prevStatusBack As Color = lblStatus.BackColor
        Dim prevStatusFore As Color = lblStatus.ForeColor
        SafeUpdateStatusLabel(lblStatus, "Loading telemetry...", Color.FromArgb(33, 150, 243), Color.White)

        ' The mapping is taken on the UI thread before the background read starts.
        Dim sourceChans As ChannelMapping = CurrentOverlayStyle().Channels.Clone()
        Dim parsed As TelemetryData = Await Task.Run(Function() ReadSessionTelemetry(strFile, sourceChans))

        ' The old status is restored only if nothing else changed the label while parsing ran.
        If lblStatus.Text = "Loading telemetry..." Then
            SafeUpdateStatusLabel(lblStatus, prevStatusText, prevStatusBack, prevStatusFore)
        End If

        ' A failed parse or a video switch returns False and leaves the current telemetry
        ' untouched.
        If parsed Is Nothing OrElse videoPath <> currentVideoPath Then Return False

        ApplyTelemetry(parsed)
        Return True
    End Function

End Class
