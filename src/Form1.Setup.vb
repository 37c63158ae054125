' Builds and wires the main window of a video player that keeps playback in step with Race Studio
' session time, which it reads from the screen through OCR. The constructor creates the LibVLC
' engine, the media player and a docked VideoView, and lays out a bottom control panel with a
' toolbar row and a seek row. It then styles the buttons, sets the tooltips and fills the More
' menu. Form1_Load reads a startup video path, attaches the slider, view and player events and
' starts the OCR reader. OnFormClosing stops background work and then releases the player, the
' engine and the OCR reader in a fixed order.
Imports LibVLCSharp.Shared
Imports LibVLCSharp.WinForms
Imports System.Net.Http
Imports System.Threading
Imports System.Text.Json
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging


Partial Public Class Form1
    Inherits Form

#Region "Members"

    '===================================================================
    ' Fields — grouped by area
    '===================================================================

    ' Telemetry & Race Studio Integration
    Private ReadOnly raceStudio As New RaceStudioWindow()
    ''' <summary>
    ''' Field initialisers run before the constructor body, so the settings are loaded and handed to
    ''' the finder before any window or player exists.
    ''' </summary>
    Private ReadOnly sessionFinder As New SessionFinder(Rs3Settings.Load())
    ''' <summary>
    ''' Fires five times a second once started; it is not started here, but OnFormClosing stops it
    ''' so no tick runs against a disposed player.
    ''' </summary>
    Private WithEvents captureTimer As New System.Windows.Forms.Timer With {.Interval = 200}
    Private captureBlocked As Boolean = False
    Private lastImageFingerprint As Integer = 0
    Private lastOcrRawText As String = ""
    Private lastMatchedOcrLine As String = ""
    Private lastSessTFound As Boolean = False

    ' Video state
    Private currentVideoPath As String = String.Empty
    Private videoOffsetSeconds As Double = 0
    ''' <summary>
    ''' Default frame rate of 30 fps; it is kept until something assigns a different value.
    ''' </summary>
    Private frameRate As Double = 30.0
    Private justloaded As Boolean = False
    Private isProcessingTimer As Boolean = False
    Private videoReady As Boolean = False
    Private isSeekingVideo As Boolean = False

    ' Video view layout / aspect resizing
    Private videoAspectRatio As Double = 16.0 / 9.0
    Private isResizing As Boolean = False

    ' Control panel visibility (in regular app-toolbar)
    Private controlsVisible As Boolean = True
    Private isRestoringWindow As Boolean = False
    Private skipNextResizeEndAdjust As Boolean = False

    ''' <summary>
    ''' Starts in trial mode; nothing in this part of the class clears it.
    ''' </summary>
    Private trialMode As Boolean = True

    ' Licence check (start-up)
    Private startupLicenceChecked As Boolean = False

    Private WithEvents tip As New ToolTip()

    ' Playback Speed
    Private currentPlaybackRate As Single = 1.0F
    Private lastVolume As Integer = 100

    ' Toast Notification
    Private WithEvents tmrToast As New System.Windows.Forms.Timer()

    ' Telemetry overlay
    Private telemetryOverlayVisible As Boolean = False
    Private WithEvents mnuLoadTelemetry As New ToolStripMenuItem("Load Telemetry CSV...")
    Private WithEvents mnuToggleTelemetry As New ToolStripMenuItem("Show Telemetry Overlay")
    Private WithEvents mnuLinkSession As New ToolStripMenuItem("Link Video to Session...")
    Private WithEvents mnuExportOverlay As New ToolStripMenuItem("Export Video...")
    Private WithEvents mnuOverlaySettings As New ToolStripMenuItem("Overlay Settings...")
    Private exportInProgress As Boolean = False
    Private linkingInProgress As Boolean = False
    Private indexRunning As Boolean = False

    ' Sync Assistant
    Private WithEvents mnuSyncAtLine As New ToolStripMenuItem("Sync Assistant...")
    Private assistTrackedRows As Rectangle = Rectangle.Empty
    Private assistEngineNote As String = ""

    ' Trimming UI
    Private WithEvents mnuTrim As New ToolStripMenuItem("Trim Video")
    Private WithEvents mnuTrimBefore As New ToolStripMenuItem("Cut Off Everything Before Here...")
    Private WithEvents mnuTrimAfter As New ToolStripMenuItem("Cut Off Everything After Here...")
    Private updateCheckRunning As Boolean = False

    ''' <summary>
    ''' The strip is tied to the position slider in the constructor through its Track property, and
    ''' both share pnlSeek.
    ''' </summary>
    Private WithEvents lapTicks As New LapTickStrip With {.Height = LapStripHeight}
    Private isScrubbing As Boolean = False
    Private pendingSeekMs As Long = -1
    Private lastSeekTick As Long = 0
    ''' <summary>
    ''' Keyed by the lower-cased PNG file name, so each icon is decoded and scaled once and the same
    ''' Bitmap object is reused; entries are never removed or disposed.
    ''' </summary>
    Private iconCache As New Dictionary(Of String, Image)()
    Private WithEvents btnOpenVideo As New Button()
    Private WithEvents btnPlayPause As New Button()
    Private WithEvents btnPrevFrame As New Button()
    Private WithEvents btnNextFrame As New Button()
    Private WithEvents btnMinus1s As New Button()
    Private WithEvents btnPlus1s As New Button()
    Private WithEvents btnSelectRegion As New Button()
    Private WithEvents btnSetSync As New Button()
    Private WithEvents btnToggleSync As New Button()
    Private WithEvents btnToggleTelemetry As New Button()
    Private WithEvents btnToggleTopMost As New Button()
    Private WithEvents picToggleControls As New PictureBox()
    ''' <summary>
    ''' The 130-pixel width matches the 130-pixel absolute fourth column of bottomRow, where this
    ''' label sits.
    ''' </summary>
    Private WithEvents lblStatus As New Label() With {
    .Width = 130, .Height = 25, .Text = "Ready",
    .Font = New Font("Segoe UI", 8, FontStyle.Regular),
    .Padding = New Padding(1), .TextAlign = ContentAlignment.TopCenter,
    .BackColor = Color.FromArgb(200, 200, 200), .ForeColor = Color.Black,
    .BorderStyle = BorderStyle.None}
    Private WithEvents btnMore As New Button()
    ''' <summary>
    ''' Filled at the end of the constructor and opened by btnMore_Click just below the button.
    ''' </summary>
    Private moreMenu As New ContextMenuStrip() ' "Kebab" style menu
    Private WithEvents mnuPlaybackSpeed As New ToolStripMenuItem("Playback Speed")
    Private WithEvents mnuSpeedSuperSlow As New ToolStripMenuItem("Super Slow (0.2x)")
    Private WithEvents mnuSpeedSlow As New ToolStripMenuItem("Slow (0.5x)")
    Private WithEvents mnuSpeedNormal As New ToolStripMenuItem("Normal (1.0x)")
    Private WithEvents mnuSpeedFast As New ToolStripMenuItem("Fast (1.5x)")
    Private WithEvents mnuSpeedVeryFast As New ToolStripMenuItem("Very Fast (2.0x)")
    Private WithEvents mnuHideControls As New ToolStripMenuItem("Hide / Show Controls")
    Private WithEvents mnuHelp As New ToolStripMenuItem("Help")
    Private WithEvents mnuShortcuts As New ToolStripMenuItem("Keyboard Shortcuts")
    Private WithEvents mnuAbout As New ToolStripMenuItem("About TalvaLin")
    Private WithEvents mnuLicence As New ToolStripMenuItem("Activate / Change Licence")
    Private WithEvents mnuCheckUpdates As New ToolStripMenuItem("Check for Updates...")
    ''' <summary>
    ''' CheckOnClick makes every click flip Checked, so the item acts as an on/off switch that
    ''' starts on.
    ''' </summary>
    Private WithEvents mnuAutoUpdates As New ToolStripMenuItem("Check for updates automatically") With {
        .CheckOnClick = True, .Checked = True}
    Private WithEvents mnuWebsite As New ToolStripMenuItem("Visit Website")
    ''' <summary>
    ''' The slider works on a fixed 0–1000 scale with single-step changes; TickFrequency shows
    ''' nothing, because TickStyle is set to None in the constructor.
    ''' </summary>
    Private WithEvents tbarVidPos As New TrackBar With {
    .Minimum = 0, .Maximum = 1000, .TickFrequency = 100,
    .LargeChange = 1, .SmallChange = 1}
    ''' <summary>
    ''' Holds both the slider and the lap strip; their placement is done by LayoutSeekPanel, not by
    ''' docking.
    ''' </summary>
    Private pnlSeek As New Panel With {
    .Dock = DockStyle.Fill, .Margin = New Padding(0), .Padding = New Padding(0)}
    Private WithEvents lblCurrentTime As New Label() With {
    .Text = "00:00.00",
    .Font = New Font("Segoe UI", 9, FontStyle.Regular),
    .TextAlign = ContentAlignment.TopRight, .Padding = New Padding(2)}
    Private WithEvents lblTotalTime As New Label() With {
    .Text = "00:00.00",
    .Font = New Font("Segoe UI", 9, FontStyle.Regular),
    .TextAlign = ContentAlignment.TopLeft, .Padding = New Padding(2)}
    Private updatingSlider As Boolean = False
    Private sessionFilter As New SessionTimeFilter()
    ''' <summary>
    ''' Rectangle.Empty means no region has been set; the constructor loads the saved region from
    ''' SettingsStore.
    ''' </summary>
    Private captureRegion As Rectangle = Rectangle.Empty
    Private trackedRegion As Rectangle = Rectangle.Empty
    Private captureRegionRel As Rectangle = Rectangle.Empty
    Private autoCaptureRegion As Rectangle = Rectangle.Empty

#End Region

    '-----------------------
    ' CONSTRUCTOR
    '-----------------------

    Public Sub New()
        ' Set initial window state.
        Me.Text = "RS3 Video Sync"
        ' Client size is set, not outer size, so the 800x520 area excludes borders and title bar.
        Me.ClientSize = New System.Drawing.Size(800, 520)
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Set the desired window icon
        Try
            ' A missing or unreadable icon file is ignored, and the form keeps the default icon.
            Me.Icon = New Icon(Path.Combine(Application.StartupPath, "Images\talvalin-icon.ico"))
        Catch : End Try

        SplashForm.SetStatus("Starting the video engine...")
        ' Core.Initialize loads the native LibVLC libraries and must run before the first LibVLC
        ' is constructed.
        Core.Initialize()
        Me.AutoScaleMode = AutoScaleMode.None 'Workaround to mitigate VLC's interference with scaling
        libVLC = New LibVLC()

        SplashForm.SetStatus("Setting up the window...")
        ' The player is built from the single LibVLC instance, and the view is bound to it before
        ' it is added to the form.
        mediaPlayer = New MediaPlayer(libVLC)
        videoView = New VideoView() With {.MediaPlayer = mediaPlayer, .Dock = DockStyle.Fill}
        ' The Fill view is added before pnlControls. Docking is laid out from the last-added
        ' control back, so the bottom panel takes its height first and the video fills what is
        ' left.
        Me.Controls.Add(videoView)

        ' Add PictureBox for minimal control panel hide/show icon.
        picToggleControls.SizeMode = PictureBoxSizeMode.AutoSize
        picToggleControls.BackColor = Color.Transparent
        picToggleControls.BringToFront()
        picToggleControls.Visible = True
        Me.Controls.Add(picToggleControls)

        ' 75 pixels of height: the 38-pixel topRow docks at the top and bottomRow fills the
        ' remaining 37.
        pnlControls = New Panel With {
            .Dock = DockStyle.Bottom, .Height = 75,
            .BackColor = Color.FromArgb(245, 245, 245)
        }

        ' WrapContents is off, so all twelve buttons stay on one line. At 30 pixels plus 4 of
        ' margin each, the row needs 12×34 + 20 padding = 428 pixels before it clips.
        topRow = New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .Height = 38,
            .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(10, 3, 10, 3),
            .WrapContents = False, .AutoSize = False
        }
        topRow.Controls.Add(btnOpenVideo)
        topRow.Controls.Add(btnPlayPause)
        topRow.Controls.Add(btnPrevFrame)
        topRow.Controls.Add(btnMinus1s)
        topRow.Controls.Add(btnPlus1s)
        topRow.Controls.Add(btnNextFrame)
        topRow.Controls.Add(btnSelectRegion)
        topRow.Controls.Add(btnSetSync)
        topRow.Controls.Add(btnToggleSync)
        topRow.Controls.Add(btnToggleTelemetry)
        topRow.Controls.Add(btnToggleTopMost)
        topRow.Controls.Add(btnMore)

        ' Four columns: current time (75 px), the seek panel taking all remaining width (100 %),
        ' total time (75 px) and the status label (130 px).
        Dim bottomRow As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1,
            .Padding = New Padding(3, 1, 3, 3), .BackColor = Color.FromArgb(240, 240, 240)
        }
        bottomRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 75))
        bottomRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        bottomRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 75))
        bottomRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))

        lblCurrentTime.Dock = DockStyle.Fill
        lblCurrentTime.AutoSize = False
        lblCurrentTime.BackColor = Color.FromArgb(240, 240, 240)
        lblTotalTime.Dock = DockStyle.Fill
        lblTotalTime.AutoSize = False
        lblTotalTime.BackColor = Color.FromArgb(240, 240, 240)

        tbarVidPos.Dock = DockStyle.Fill
        tbarVidPos.Anchor = AnchorStyles.Left Or AnchorStyles.Right

        bottomRow.Controls.Add(lblCurrentTime, 0, 0)
        ' The lap strip is given the slider so it can align its marks with the slider's track.
        lapTicks.Track = tbarVidPos
        lapTicks.BackColor = Color.FromArgb(240, 240, 240)
        ' These settings replace the Fill docking and anchors set just above, because pnlSeek
        ' places the slider by hand.
        tbarVidPos.Dock = DockStyle.None
        tbarVidPos.Anchor = AnchorStyles.None
        tbarVidPos.AutoSize = False
        tbarVidPos.TickStyle = TickStyle.None
        pnlSeek.Controls.Add(tbarVidPos)
        pnlSeek.Controls.Add(lapTicks)
        ' The slider and lap strip are re-laid out on every resize of pnlSeek, since neither is
        ' docked.
        AddHandler pnlSeek.Resize, Sub()
                                       LayoutSeekPanel()
                                   End Sub
        bottomRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        bottomRow.Controls.Add(pnlSeek, 1, 0)
        ' Called once directly so the slider and lap strip have a layout before any Resize event
        ' arrives.
        LayoutSeekPanel()
        bottomRow.Controls.Add(lblTotalTime, 2, 0)
        bottomRow.Controls.Add(lblStatus, 3, 0)

        ' bottomRow goes in before topRow, so the Top-docked row is laid out first and the Fill
        ' row takes the space beneath it.
        pnlControls.Controls.Add(bottomRow)
        pnlControls.Controls.Add(topRow)

        Me.Controls.Add(pnlControls)

        ' Load capture region from the settings if one is saved.
        captureRegion = SettingsStore.LoadCaptureRegion()
        captureRegionRel = SettingsStore.LoadCaptureRegionRelative()
        ' A saved region shows green "Region OK" at once. Form1_Load resets the status to "Ready"
        ' only when no region was loaded, so this state survives a successful OCR start.
        If captureRegion <> Rectangle.Empty Then
            lblStatus.Text = "Region OK"
            lblStatus.BackColor = Color.FromArgb(76, 175, 80) ' Green
            lblStatus.ForeColor = Color.White
        End If

        ' Style the top row buttons to look like a modern toolbar/ribbon.
        For Each c As Control In topRow.Controls
            If TypeOf c Is Button Then
                Dim btn As Button = CType(c, Button)
                btn.Size = New Size(30, 30)
                btn.FlatStyle = FlatStyle.Flat
                btn.FlatAppearance.BorderSize = 0
                btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(230, 230, 230)
                btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(210, 210, 210)
                btn.BackColor = Color.FromArgb(245, 245, 245)
                btn.ForeColor = Color.Black
                btn.ImageAlign = ContentAlignment.MiddleCenter
                btn.TextAlign = ContentAlignment.MiddleCenter
                btn.Padding = New Padding(0)
                btn.Margin = New Padding(2, 2, 2, 2)
            End If
        Next

        ' LoadIcon returns Nothing when no matching embedded resource exists, which leaves that
        ' button without an image.
        btnOpenVideo.Image = LoadIcon("movie-open.png")
        btnPlayPause.Image = LoadIcon("play.png")
        btnPrevFrame.Image = LoadIcon("step-backward.png")
        btnNextFrame.Image = LoadIcon("step-forward.png")
        btnMinus1s.Image = LoadIcon("step-backward-2.png")
        btnPlus1s.Image = LoadIcon("step-forward-2.png")
        btnSelectRegion.Image = LoadIcon("select-drag.png")
        btnToggleSync.Image = LoadIcon("sync.png")
        btnToggleTelemetry.Image = LoadIcon("telemetry.png")
        btnSetSync.Image = LoadIcon("set-sync.png")
        btnToggleTopMost.Image = LoadIcon("pin-top.png")
        btnMore.Text = "⋯"              ' U+22EF midline ellipsis; no PNG to lose
        btnMore.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        btnMore.Image = Nothing

        ' Add tooltips.
        tip.AutoPopDelay = 6000
        tip.InitialDelay = 300
        tip.ReshowDelay = 100
        tip.ShowAlways = True
        tip.ToolTipTitle = "RS3 Video Tools"
        tip.ToolTipIcon = ToolTipIcon.Info
        tip.BackColor = Color.FromArgb(45, 45, 48)
        tip.ForeColor = Color.White
        tip.SetToolTip(btnOpenVideo, "Open Video   <o>")
        tip.SetToolTip(btnPlayPause, "Play/Pause Video playback  <Space Bar>")
        tip.SetToolTip(btnPrevFrame, "Step back 1 frame   <Left Arrow>")
        tip.SetToolTip(btnNextFrame, "Step forward 1 frame   <Right Arrow>")
        tip.SetToolTip(btnMinus1s, "Jump back 1 second   <Down Arrow>")
        tip.SetToolTip(btnPlus1s, "Jump forward 1 second   <Up Arrow>")
        tip.SetToolTip(btnSelectRegion, "Optional: select the part of Race Studio " &
                    "that shows SessT (otherwise the channel list down its left side is searched)")
        tip.SetToolTip(btnSetSync, "Set sync position to align current video position with Race Studio session time")
        tip.SetToolTip(btnToggleSync, "Toggle Sync with Race Studio on/off   <s>")
        tip.SetToolTip(btnToggleTelemetry, "Show telemetry overlay")
        tip.SetToolTip(btnToggleTopMost, "Pin video window always on top   <t>")
        tip.SetToolTip(picToggleControls, "Hide/Show controls panel   <h>")
        tip.SetToolTip(btnMore, "More options")


        ' Build "Playback Speed" submenu and add items.
        mnuPlaybackSpeed.DropDownItems.Add(mnuSpeedSuperSlow)
        mnuPlaybackSpeed.DropDownItems.Add(mnuSpeedSlow)
        mnuPlaybackSpeed.DropDownItems.Add(mnuSpeedNormal)
        mnuPlaybackSpeed.DropDownItems.Add(New ToolStripSeparator())
        mnuPlaybackSpeed.DropDownItems.Add(mnuSpeedFast)
        mnuPlaybackSpeed.DropDownItems.Add(mnuSpeedVeryFast)
        ' Called after the speed items exist, so the check mark can be put on the item for the
        ' current rate, which starts at 1.0.
        UpdatePlaybackSpeedMenuChecks()

        ' Build the More ("⋯") context menu
        moreMenu.ShowImageMargin = False
        moreMenu.RenderMode = ToolStripRenderMode.System
        moreMenu.Items.Add(mnuPlaybackSpeed)
        moreMenu.Items.Add(mnuHideControls)
        moreMenu.Items.Add(New ToolStripSeparator())
        moreMenu.Items.Add(mnuToggleTelemetry)
        moreMenu.Items.Add(mnuLoadTelemetry)
        moreMenu.Items.Add(mnuSyncAtLine)
        moreMenu.Items.Add(mnuLinkSession)
        moreMenu.Items.Add(mnuOverlaySettings)
        moreMenu.Items.Add(mnuExportOverlay)
        ' The trim submenu is filled before mnuTrim is added, so the item already has its entries
        ' when the menu first opens.
        BuildTrimMenu()
        moreMenu.Items.Add(mnuTrim)
        moreMenu.Items.Add(New ToolStripSeparator())
        moreMenu.Items.Add(mnuHelp)
        moreMenu.Items.Add(mnuShortcuts)
        moreMenu.Items.Add(mnuAbout)
        moreMenu.Items.Add(mnuCheckUpdates)
        moreMenu.Items.Add(mnuAutoUpdates)
        moreMenu.Items.Add(New ToolStripSeparator())
        moreMenu.Items.Add(mnuLicence)
        moreMenu.Items.Add(mnuWebsite)

    End Sub

    ' Returns the full path to a file if a video file is specified as a command-line argument.
    Private Function GetStartupVideoPath() As String
        ' Any failure in reading arguments or probing the file is swallowed and gives Nothing, so
        ' a bad argument never stops startup.
        Try
            Dim args() As String = Environment.GetCommandLineArgs()
            ' args(0) is the app path; if there is an argument, it will be args(1)
            If args.Length > 1 Then
                ' Only the first argument after the program path is looked at; any further
                ' arguments are ignored.
                Dim possiblePath As String = args(1)
                If File.Exists(possiblePath) Then
                    ' Check for a valid video extension.
                    Dim ext As String = Path.GetExtension(possiblePath).ToLowerInvariant()
                    ' The extension is lower-cased first, so "Lap.MP4" gives ".mp4" and is
                    ' accepted, while "clip.webm" falls through and returns Nothing.
                    If ext = ".mp4" OrElse ext = ".mov" OrElse ext = ".avi" OrElse ext = ".mkv" Then
                        Return possiblePath
                    End If
                End If
            End If
        Catch
            ' Something went wrong at startup
        End Try
        Return Nothing
    End Function

    '---------------------------------------------
    ' BUTTON IMAGE LOADING HELPER (WITH CACHING)
    '---------------------------------------------
    Private Function LoadIcon(ByVal fileName As String) As Image
        ' Ensure fileName ends with ".png".
        If Not fileName.EndsWith(".png") Then
            ' A bare name gets the extension added, so "play" and "play.png" load the same
            ' resource.
            fileName &= ".png"
        End If

        ' Lower-casing the key makes "Play.png" and "play.png" share one cache entry.
        Dim cacheKey As String = fileName.ToLowerInvariant()
        If iconCache.ContainsKey(cacheKey) Then
            Return iconCache(cacheKey)
        End If

        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceName As String = asm.GetManifestResourceNames().
            FirstOrDefault(Function(n) n.EndsWith($"Images.{fileName}", StringComparison.OrdinalIgnoreCase))

        ' A name that is not found is not cached, so the resource search runs again on each later
        ' call for it.
        If String.IsNullOrEmpty(resourceName) Then Return Nothing

        ' The stream and the decoded image are disposed on exit. The Bitmap constructor draws a
        ' new 24x24 copy, so the cached result does not depend on either of them.
        Using stream As IO.Stream = asm.GetManifestResourceStream(resourceName)
            Using img As Image = Image.FromStream(stream)
                ' Resize the image to 24x24.
                Dim resized As New Bitmap(img, New Size(24, 24))
                ' One cached Bitmap can be shared by several buttons. They still show it as the
                ' form closes, so it is left undisposed (see OnFormClosing).
                iconCache(cacheKey) = resized
                Return resized
            End Using
        End Using
    End Function

    '------------------
    ' LOAD HANDLER
    '------------------

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Capture any startup video file argument before anything else runs.
        strStartupVideoPath = GetStartupVideoPath()

        ' Slider setup.
        AddHandler tbarVidPos.Scroll, AddressOf tbarVidPos_Scroll
        ' Losing mouse capture, which happens when the thumb is released, or losing focus both end
        ' a scrub, so a seek cannot stay half-finished.
        AddHandler tbarVidPos.MouseCaptureChanged, Sub() EndSeek()
        AddHandler tbarVidPos.LostFocus, Sub() EndSeek()

        ' Video view property setup.
        AddHandler videoView.SizeChanged, Sub() OnVideoViewSizeChanged()
        ' Moves of the video view are reported along with size changes, so anything placed over
        ' the video can follow it.
        AddHandler videoView.LocationChanged, Sub() OnVideoViewLocationChanged()

        ' Media player event setups.
        AddHandler mediaPlayer.TimeChanged, AddressOf MediaPlayer_TimeChanged
        ' Time changes drive the position display while playing; a length change gives the total
        ' duration once media is parsed.
        AddHandler mediaPlayer.LengthChanged, AddressOf MediaPlayer_LengthChanged

        SplashForm.SetStatus("Loading text recognition...")
        Try
            ' Local tessdata (loads Tesseract from NuGet once)
            Dim t As String = IO.Path.Combine(Application.StartupPath, "tessdata")
            ' The reader is built from the tessdata folder beside the executable. On any failure
            ' the user is told, the status turns red and ocrReader is left as Nothing for the rest
            ' of the session.
            ocrReader = New OcrReader(t)
            ' A saved capture region keeps its "Region OK" status.
            If captureRegion = Rectangle.Empty Then
                lblStatus.Text = "Ready"
                lblStatus.BackColor = Color.FromArgb(200, 200, 200)
                lblStatus.ForeColor = Color.Black
            End If
        Catch ex As Exception
            MessageBox.Show("Tesseract init failed: " & ex.Message &
                            vbCrLf & "Ensure tessdata\eng.traineddata exists.",
                            "OCR error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblStatus.Text = "OCR Start Failed"
            lblStatus.BackColor = Color.FromArgb(244, 67, 54) ' Red
            lblStatus.ForeColor = Color.White
            ocrReader = Nothing
        End Try

        ' The toggle picture is placed here, after the constructor has built the layout it sits
        ' on.
        PositionControlsTogglePic()
        SplashForm.SetStatus("Almost ready...")

    End Sub

    '-------------------
    ' CLOSE HANDLER
    '-------------------

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        ' Stop background work and clean up the VLC components before the form closes.
        StopBackgroundIndexing()
        ' Background indexing is stopped and window settings are saved while the player and
        ' controls still exist.
        SaveWindowSettings()
        captureTimer.Stop()
        ' Playback is stopped before the player is disposed, so no further time events arrive
        ' during teardown.
        mediaPlayer?.Stop()
        ' The view lets go of the player first; otherwise, as its handle goes, it sets the disposed player's window.
        videoView.MediaPlayer = Nothing
        ' The player is disposed before the LibVLC instance that created it.
        mediaPlayer?.Dispose()
        libVLC?.Dispose()
        ocrReader?.Dispose()
        ' Clean up the last-captured bitmap to prevent memory leaks.
        If lastCapturedBmp IsNot Nothing Then
            lastCapturedBmp.Dispose()
            lastCapturedBmp = Nothing
        End If
        ' Make sure the OCR Inspector window is closed.
        If ocrInspector IsNot Nothing AndAlso Not ocrInspector.IsDisposed Then
            ocrInspector.Close()
            ocrInspector = Nothing
        End If
        ' The cached icons are left undisposed: the toggle picture and the buttons still show them.
        ' This raises the FormClosing event, so any FormClosing handlers run after the player and OCR
        ' engine are already disposed.
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub btnPlayPause_Click(sender As Object, e As EventArgs) Handles btnPlayPause.Click
        TogglePlayPause()
    End Sub

    Private Sub btnPlus1s_Click(sender As Object, e As EventArgs) Handles btnPlus1s.Click
        StepVideoSeconds(1.0)
    End Sub

    Private Sub btnMinus1s_Click(sender As Object, e As EventArgs) Handles btnMinus1s.Click
        StepVideoSeconds(-1.0)
    End Sub

    Private Sub btnNextFrame_Click(sender As Object, e As EventArgs) Handles btnNextFrame.Click
        StepVideoFrames(1)
    End Sub

    Private Sub btnPrevFrame_Click(sender As Object, e As EventArgs) Handles btnPrevFrame.Click
        StepVideoFrames(-1)
    End Sub

    Private Sub btnToggleTopMost_Click(sender As Object, e As EventArgs) Handles btnToggleTopMost.Click
        ToggleTopMostState()
    End Sub

    ''' <summary>
    ''' Routes to the menu item through PerformClick, so the toolbar button and the menu share a
    ''' single click handler and its state.
    ''' </summary>
    Private Sub btnToggleTelemetry_Click(sender As Object, e As EventArgs) Handles btnToggleTelemetry.Click
        ' delegate to the existing handler for the menu item
        mnuToggleTelemetry.PerformClick()
    End Sub

    Private Sub btnToggleSync_Click(sender As Object, e As EventArgs) Handles btnToggleSync.Click
        ToggleSyncState()
    End Sub

    Private Sub btnOpenVideo_Click(sender As Object, e As EventArgs) Handles btnOpenVideo.Click
        ' Passes an empty path to OpenVideoFile rather than a file name.
        OpenVideoFile("")
    End Sub

    Private Sub picToggleControls_Click(sender As Object, e As EventArgs) Handles picToggleControls.Click
        ToggleControls()
    End Sub

    Private Sub btnMore_Click(sender As Object, e As EventArgs) Handles btnMore.Click
        ' The label is refreshed from controlsVisible each time, so the menu shows the action that
        ' a click will perform.
        mnuHideControls.Text = If(controlsVisible, "Hide Controls", "Show Controls")
        ' Point (0, Height) in button coordinates is the button's bottom-left corner, so the menu
        ' opens directly below it.
        moreMenu.Show(btnMore, New Point(0, btnMore.Height))
    End Sub

End Class
