' Persists two kinds of JSON settings: a sync file beside each video, and one app-wide file in a
' folder under the local application data directory. Every partial save (sync offset, overlay,
' updates, capture region) loads the whole settings object, replaces one part and writes the whole
' object back, so the other fields survive. Every load falls back to a new default object when the
' file is missing, unreadable or holds JSON null. Video load failures are silent, while app
' settings failures show a message box. Overlay loading also clamps stored values and resets a
' layout that no member names.
Imports System.Drawing
Imports System.IO
Imports System.Text.Json

Public Module SettingsStore

    ''' <summary>
    ''' Shared by both save paths so each settings file is written indented.
    ''' </summary>
    Private ReadOnly JsonOptions As New JsonSerializerOptions With {
        .WriteIndented = True
    }

    ' ──── Per-video settings ─────────────────────────────────────────────────

    Private Function GetSyncFilePath(videoPath As String) As String
        ' e.g. "ride.mp4" → "ride.mp4_sync.json"
        Return Path.ChangeExtension(videoPath, Path.GetExtension(videoPath) & "_sync.json")
    End Function

    ''' <summary>
    ''' Any exception, such as a locked file or bad JSON, is swallowed and yields defaults. A
    ''' following SaveSyncOffset then writes those defaults plus the new offset over the unreadable
    ''' file.
    ''' </summary>
    Public Function LoadVideoSettings(videoPath As String) As VideoSyncData
        Try
            Dim syncFile = GetSyncFilePath(videoPath)
            If File.Exists(syncFile) Then
                Dim json = File.ReadAllText(syncFile)
                Dim data = JsonSerializer.Deserialize(Of VideoSyncData)(json)
                ' Deserialize gives Nothing for a file holding the JSON literal null, so that case
                ' also falls through to defaults.
                If data IsNot Nothing Then Return data
            End If
        Catch
        End Try
        Return New VideoSyncData()
    End Function

    Public Sub SaveVideoSettings(videoPath As String, settings As VideoSyncData)
        Try
            Dim syncFile = GetSyncFilePath(videoPath)
            ' WriteAllText replaces the whole file. Errors only reach the user as a message box
            ' and are not rethrown, so callers cannot tell that the save failed.
            File.WriteAllText(syncFile, JsonSerializer.Serialize(settings, JsonOptions))
        Catch ex As Exception
            MessageBox.Show("Error saving video settings: " & ex.Message)
        End Try
    End Sub

    Public Sub SaveSyncOffset(videoPath As String, offsetSeconds As Double)
        ' Reading first keeps every other field already stored in the sync file.
        Dim settings = LoadVideoSettings(videoPath)
        settings.OffsetSeconds = offsetSeconds
        SaveVideoSettings(videoPath, settings)
    End Sub

    Public Function LoadSyncOffset(videoPath As String) As Double
        ' With no readable file, this is whatever offset a fresh VideoSyncData holds.
        Return LoadVideoSettings(videoPath).OffsetSeconds
    End Function

    ' ──── App-level settings ──────────────────────────────────────────────────

    Private Function GetAppSettingsPath() As String
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TalvaLin")
        ' The folder is created on demand at every call, so both load and save can assume it
        ' exists. Callers invoke this inside their Try blocks.
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        Return Path.Combine(folder, "TalvaLin_Settings.json")
    End Function

    Public Function LoadAppSettings() As AppSettings
        Try
            Dim settingsFile = GetAppSettingsPath()
            If File.Exists(settingsFile) Then
                Dim json = File.ReadAllText(settingsFile)
                Dim settings = JsonSerializer.Deserialize(Of AppSettings)(json)
                If settings IsNot Nothing Then Return settings
            End If
        Catch ex As Exception
            ' Every overlay, update and capture accessor goes through here, so a broken file can
            ' raise this message once per call.
            MessageBox.Show("Error loading app settings: " & ex.Message)
        End Try
        Return New AppSettings()
    End Function

    Public Sub SaveAppSettings(settings As AppSettings)
        Try
            Dim settingsFile = GetAppSettingsPath()
            File.WriteAllText(settingsFile, JsonSerializer.Serialize(settings, JsonOptions))
        Catch ex As Exception
            MessageBox.Show("Error saving app settings: " & ex.Message)
        End Try
    End Sub

    ' ──── Overlay settings (lives inside AppSettings on disk) ─────────────────

    Public Function LoadOverlaySettings() As OverlaySettings
        Dim overlay = LoadAppSettings().Overlay
        ' A file written without an overlay section deserialises with Overlay as Nothing.
        If overlay Is Nothing Then Return New OverlaySettings()

        ' Clamps opacity to 0.15–1.0. For example, a stored 0.05 becomes 0.15 and 1.4 becomes 1.0.
        overlay.Opacity = Math.Max(0.15, Math.Min(1.0, overlay.Opacity))
        overlay.SizePercent = Math.Max(OverlaySettings.MinSizePercent, Math.Min(OverlaySettings.MaxSizePercent, overlay.SizePercent))
        ' Migrate each layout's own preset size up onto the shared live width.
        overlay.SetLayoutSize(OverlayLayout.Strip, overlay.StripSizePercent)
        overlay.SetLayoutSize(OverlayLayout.Column, overlay.ColumnSizePercent)
        ' JSON can carry an enum as any number, so a value no OverlayLayout member names falls
        ' back to Clean.
        If Not [Enum].IsDefined(GetType(OverlayLayout), overlay.Layout) Then
            overlay.Layout = OverlayLayout.Clean
        End If
        ' The clamped values are returned but not written back; the file keeps the raw values
        ' until SaveOverlaySettings runs.
        Return overlay
    End Function

    Public Sub SaveOverlaySettings(overlay As OverlaySettings)
        ' The full settings are reloaded so the capture region and update settings stored beside
        ' the overlay are kept.
        Dim settings = LoadAppSettings()
        settings.Overlay = overlay
        SaveAppSettings(settings)
    End Sub

    Public Function LoadUpdateSettings() As UpdateSettings
        Return If(LoadAppSettings().Updates, New UpdateSettings())
    End Function

    Public Sub SaveUpdateSettings(updates As UpdateSettings)
        Dim settings = LoadAppSettings()
        settings.Updates = updates
        SaveAppSettings(settings)
    End Sub

    ' ──── Capture region ──────────────────────────────────────────────────────

    Private Function ToSaved(r As Rectangle) As SavedRectangle
        ' An empty rectangle is stored as null, and FromSaved maps null back to Rectangle.Empty,
        ' so "no region" round-trips.
        If r = Rectangle.Empty Then Return Nothing
        Return New SavedRectangle With {.X = r.X, .Y = r.Y, .Width = r.Width, .Height = r.Height}
    End Function

    Private Function FromSaved(s As SavedRectangle) As Rectangle
        If s Is Nothing Then Return Rectangle.Empty
        Return New Rectangle(s.X, s.Y, s.Width, s.Height)
    End Function

    ''' <summary>
    ''' Both rectangles are written together; either one that is Rectangle.Empty is stored as null.
    ''' </summary>
    Public Sub SaveCaptureRegion(region As Rectangle, relativeToWindow As Rectangle)
        Dim settings = LoadAppSettings()
        settings.CaptureRegion = ToSaved(region)
        settings.CaptureRegionRelative = ToSaved(relativeToWindow)
        SaveAppSettings(settings)
    End Sub

    Public Function LoadCaptureRegion() As Rectangle
        ' Gives Rectangle.Empty when no region was saved or the file cannot be read.
        Return FromSaved(LoadAppSettings()?.CaptureRegion)
    End Function

    Public Function LoadCaptureRegionRelative() As Rectangle
        Return FromSaved(LoadAppSettings()?.CaptureRegionRelative)
    End Function

End Module
