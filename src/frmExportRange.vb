Imports System.Globalization

''' <summary>
''' The Export dialog. It stays open while you use it, so you can drag the seek bar in the
''' video to find your start and end, and the length box tells you how long the clip will be.
''' The dialog reads the player's position on a timer.
''' </summary>
Public Class frmExportRange

    ''' <summary>
    ''' A lap export runs from this long before the lap starts to this long after it ends, so
    ''' the braking and the stretch out of the corner are there too.
    ''' </summary>
    Private Const LapPaddingSeconds As Double = 3

    ''' <summary>
    ''' The length of the trial version's overlay window, used in the trial note's wording.
    ''' </summary>
    Public Const TrialOverlaySeconds As Double = 180

    Private ReadOnly data As TelemetryData
    Private ReadOnly offset As Double
    Private ReadOnly currentVideoSeconds As Func(Of Double)
    Private ReadOnly videoLength As Double
    Private ReadOnly trial As Boolean
    ''' <summary>
    ''' Computed once at dialog construction so the lap-choice labels and the export agree.
    ''' The telemetry does not change while the dialog is open.
    ''' </summary>
    Private ReadOnly fastestLap As Integer

    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, so OnTick can change controls directly.
    ''' </summary>
    Private ReadOnly tick As New Timer() With {.Interval = 150}

    Private startLocked As Boolean = False
    Private endLocked As Boolean = False
    Private startSeconds As Double = 0
    Private endSeconds As Double = 0
    ''' <summary>
    ''' Set only while SetText writes a box. The TextChanged handlers use it to tell the dialog's
    ''' own updates from typing, which would otherwise lock the times and switch to the custom
    ''' section.
    ''' </summary>
    Private updatingText As Boolean = False

    ''' <summary>
    ''' The user chose what to export. The dialog closes itself first.
    ''' </summary>
    Public Event ExportChosen(choice As ExportChoice)

    ''' <summary>
    ''' Ticking or unticking Include the telemetry overlay, so the owner can show or hide the
    ''' preview. The export itself follows the tick when the Export button is clicked.
    ''' </summary>
    Public Event OverlayPreviewChanged(show As Boolean)

    ''' <summary>
    ''' Nothing until the first UpdateFastCopy call, so the first time fast copy is possible it
    ''' counts as becoming possible and gets ticked.
    ''' </summary>
    Private fastCopyWasPossible As Boolean? = Nothing
    Private fastCopyPossible As Boolean

    ''' <summary>
    ''' Whether Include the telemetry overlay is ticked.
    ''' </summary>
    Public ReadOnly Property OverlayIncluded As Boolean
        Get
            Return chkOverlay.Checked
        End Get
    End Property

    Public Sub New(telemetry As TelemetryData, offsetSeconds As Double, currentSeconds As Func(Of Double), lengthSeconds As Double, trialVersion As Boolean, overlayUnavailableReason As String)
        chkOverlay = New CheckBox() With {.Text = "Include the telemetry overlay", .AutoSize = True}

        lblOverlayNote = New Label() With {.AutoSize = False}

        rbLap = New RadioButton() With {.AutoSize = True}
        rbFastest = New RadioButton() With {.AutoSize = True}
        rbLaps = New RadioButton() With {.Text = "Laps:", .AutoSize = True}
        cboFrom = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 148}
        lblTo = New Label() With {.Text = "to", .AutoSize = True}
        cboTo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 148}
        rbCustom = New RadioButton() With {.Text = "A section I choose (scrub the video or type the times):", .AutoSize = True}

        txtStart = New TextBox() With {.Width = 92}
        btnStart = New Button() With {.Text = "Set start point", .Size = New Size(150, 30)}
        txtEnd = New TextBox() With {.Width = 92}
        btnEnd = New Button() With {.Text = "Set end point", .Size = New Size(150, 30)}
        txtLength = New TextBox() With {.Width = 60}

        rbWhole = New RadioButton() With {.Text = "The whole video", .AutoSize = True}

        cboSize = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300}

        chkFastCopy = New CheckBox() With {.Text = "Fast copy: no re-encoding, no quality loss", .AutoSize = True}

        lblFastCopyNote = New Label() With {.AutoSize = False}

        lblTrial = New Label() With {.AutoSize = False, .ForeColor = Color.FromArgb(245, 180, 90)}
        ' Why the export cannot start is shown in the form itself.
        lblError = New Label() With {.AutoSize = False, .ForeColor = Color.FromArgb(255, 140, 120)}

        trial = trialVersion
        ' Telemetry with no lap starts is treated like no telemetry. Later code checks only data
        ' Is Nothing and may index LapStarts whenever data is set.
        data = If(telemetry IsNot Nothing AndAlso telemetry.LapStarts IsNot Nothing AndAlso telemetry.LapStarts.Count > 0, telemetry, Nothing)
        offset = offsetSeconds
        currentVideoSeconds = currentSeconds
        videoLength = lengthSeconds
        fastestLap = ReferenceLap.FindFastestLap(data)

        Text = "Export video"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(470, 718)

        Dim rowText = Color.FromArgb(167, 183, 198)

        Dim title = New Label() With {.Text = "Export video", .Font = New Font("Segoe UI", 15, FontStyle.Bold), .Location = New Point(24, 14), .Size = New Size(422, 32)}
        Dim subtitle = New Label() With {.Text = "This window stays open, so you can use the seek bar to find your points.", .Font = New Font("Segoe UI", 9.5), .ForeColor = rowText, .Location = New Point(24, 50), .Size = New Size(422, 44)}

        Dim baseControls = New Object() {chkOverlay, rbLap, rbFastest, rbLaps, rbCustom, rbWhole, lblTo, txtStart, txtEnd, txtLength, chkFastCopy}
        For Each ctl As Control In baseControls
            ctl.Font = New Font("Segoe UI", 10)
            ctl.ForeColor = Color.White
        Next

        Dim buttons = New Button() {btnStart, btnEnd}
        For Each b In buttons
            b.FlatStyle = FlatStyle.Flat
            b.BackColor = Color.FromArgb(33, 48, 64)
            b.ForeColor = Color.White
            b.Font = New Font("Segoe UI", 9)
            b.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)
        Next

        Dim textboxes = New TextBox() {txtStart, txtEnd, txtLength}
        For Each t In textboxes
            t.BackColor = Color.FromArgb(18, 30, 44)
            t.ForeColor = Color.White
            t.BorderStyle = BorderStyle.FixedSingle
        Next

        Dim combos = New ComboBox() {cboFrom, cboTo, cboSize}
        For Each combo In combos
            combo.Font = New Font("Segoe UI", 9.5)
        Next
        lblError.Font = New Font("Segoe UI", 9)

        Dim notes = New Label() {lblOverlayNote, lblFastCopyNote}
        For Each n In notes
            n.Font = New Font("Segoe UI", 9)
            n.ForeColor = Color.FromArgb(120, 135, 150)
        Next
        lblTrial.Font = New Font("Segoe UI", 9.5)
        ' 180 seconds shown with the "0" format reads as 3 minutes.
        lblTrial.Text = If(trial,
            $"Trial version: re-encoded exports carry a small TalvaLin watermark (fast copies don't), and the overlay shows for the first {TrialOverlaySeconds / 60:0} minutes. The full version removes both.", "")

        ' These labels are not referenced again, so they stay local.
        Dim lblPad = New Label() With {.Text = $"Lap exports include {LapPaddingSeconds:0} seconds before and after.", .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(120, 135, 150), .AutoSize = True}
        Dim lblStartCap = New Label() With {.Text = "Start", .AutoSize = True, .Font = New Font("Segoe UI", 9.5), .ForeColor = rowText}
        Dim lblEndCap = New Label() With {.Text = "End", .AutoSize = True, .Font = New Font("Segoe UI", 9.5), .ForeColor = rowText}
        Dim lblLenCap = New Label() With {.Text = "Length", .AutoSize = True, .Font = New Font("Segoe UI", 9.5), .ForeColor = rowText}
        Dim lblLenHint = New Label() With {.Text = "seconds (or type a length)", .AutoSize = True, .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(120, 135, 150)}
        Dim lblSize = New Label() With {.Text = "Video size:", .AutoSize = True, .Font = New Font("Segoe UI", 10), .ForeColor = Color.White}

        cboSize.Items.AddRange({"Same as the original", "1080p (1920 wide)", "720p (1280 wide), good for phones", "480p (854 wide), small"})
        cboSize.SelectedIndex = 0

        If overlayUnavailableReason Is Nothing Then
            chkOverlay.Checked = True
            lblOverlayNote.Text = "Untick to export just the video."
        Else
            chkOverlay.Checked = False
            chkOverlay.Enabled = False
            lblOverlayNote.Text = overlayUnavailableReason
        End If

        chkOverlay.Location = New Point(24, 98)
        lblOverlayNote.Location = New Point(44, 124) : lblOverlayNote.Size = New Size(402, 42)
        ' Which lap gets exported: the lap at the current position, the fastest lap, or a
        ' range you choose.
        rbLap.Location = New Point(24, 168)
        rbFastest.Location = New Point(24, 200)
        rbLaps.Location = New Point(24, 232)
        cboFrom.Location = New Point(100, 230)
        lblTo.Location = New Point(256, 234)
        cboTo.Location = New Point(290, 230)
        lblPad.Location = New Point(44, 260)
        rbCustom.Location = New Point(24, 290)
        lblStartCap.Location = New Point(44, 326) : txtStart.Location = New Point(124, 322) : btnStart.Location = New Point(226, 320)
        lblEndCap.Location = New Point(44, 362) : txtEnd.Location = New Point(124, 358) : btnEnd.Location = New Point(226, 356)
        lblLenCap.Location = New Point(44, 398) : txtLength.Location = New Point(124, 394) : lblLenHint.Location = New Point(192, 399)
        rbWhole.Location = New Point(24, 436)
        lblSize.Location = New Point(24, 478) : cboSize.Location = New Point(146, 474)
        chkFastCopy.Location = New Point(24, 512) : lblFastCopyNote.Location = New Point(44, 538) : lblFastCopyNote.Size = New Size(402, 48)
        ' At higher scaling the trial note and the error can reach into the button row.
        ' OnLoad and WndProc (WM_DPICHANGED) measure the wrap height at the real DPI and push the
        ' buttons down.
        lblTrial.Location = New Point(24, 592) : lblTrial.Size = New Size(422, 44)
        lblError.Location = New Point(24, 638) : lblError.Size = New Size(422, 22)

        PopulateLaps()
        UpdateFastCopy()

        AddHandler chkOverlay.CheckedChanged,
            Sub()
                UpdateFastCopy()
                RaiseEvent OverlayPreviewChanged(chkOverlay.Checked)
                If chkOverlay.Enabled Then
                    ' While the overlay is unavailable, its note keeps the reason given to the
                    ' constructor.
                    lblOverlayNote.Text = If(chkOverlay.Checked, "Untick to export just the video.", "Just the video will be exported.")
                End If
            End Sub
        AddHandler cboSize.SelectedIndexChanged, Sub() UpdateFastCopy()

        btnOk = MakeButton("Export...", New Point(24, 668), 130, True)
        btnClose = MakeButton("Close", New Point(166, 668), 110, False)
        AddHandler btnClose.Click, Sub() Me.Close()
        AcceptButton = btnOk
        CancelButton = btnClose

        AddHandler btnOk.Click, AddressOf OnExportClicked

        ' The start follows the current position until it is set; the end starts at the
        ' end of the video.
        startSeconds = Math.Max(0.0, currentVideoSeconds())
        endSeconds = videoLength
        SetText(txtStart, FormatClock(startSeconds))
        SetText(txtEnd, FormatClock(endSeconds))
        SetText(txtLength, FormatLength(endSeconds - startSeconds))

        AddHandler btnStart.Click, AddressOf OnStartButton
        AddHandler btnEnd.Click, AddressOf OnEndButton
        ' Typing a start locks it, so the timer stops overwriting what is typed. A typed time that
        ' can be read becomes the start or end, and the length follows it.
        AddHandler txtStart.TextChanged,
            Sub()
                If Not updatingText Then
                    rbCustom.Checked = True
                    startLocked = True
                    If TryParseClock(txtStart.Text, startSeconds) Then SetText(txtLength, FormatLength(endSeconds - startSeconds))
                End If
            End Sub
        AddHandler txtEnd.TextChanged,
            Sub()
                If Not updatingText Then
                    rbCustom.Checked = True
                    endLocked = True
                    If TryParseClock(txtEnd.Text, endSeconds) Then SetText(txtLength, FormatLength(endSeconds - startSeconds))
                End If
            End Sub
        AddHandler txtLength.TextChanged, AddressOf OnLengthTyped

        ' Choosing a from or to lap selects the lap range and keeps from no later than to.
        AddHandler cboFrom.SelectedIndexChanged,
            Sub()
                rbLaps.Checked = True
                ' Setting the other combo fires its handler too. Its condition is false by then,
                ' so the two handlers do not loop.
                If cboTo.SelectedIndex < cboFrom.SelectedIndex Then cboTo.SelectedIndex = cboFrom.SelectedIndex
            End Sub
        AddHandler cboTo.SelectedIndexChanged,
            Sub()
                rbLaps.Checked = True
                If cboTo.SelectedIndex < cboFrom.SelectedIndex Then cboFrom.SelectedIndex = cboTo.SelectedIndex
            End Sub

        AddHandler tick.Tick, AddressOf OnTick
        tick.Start()

        Controls.AddRange({title, subtitle, chkOverlay, lblOverlayNote, rbLap, rbFastest, rbLaps, cboFrom, lblTo, cboTo, lblPad, rbCustom,
                           lblStartCap, txtStart, btnStart, lblEndCap, txtEnd, btnEnd, lblLenCap, txtLength, lblLenHint,
                           rbWhole, lblSize, cboSize, chkFastCopy, lblFastCopyNote, lblTrial, lblError, btnOk, btnClose})
    End Sub

    ''' <summary>Gives the wrapping bottom labels their real height and, when they outgrow the space, moves the buttons down.</summary>
    Private Sub FitBottomNotes()
        ' UpdateFastCopy runs in the constructor before btnOk and btnClose are made, so there is
        ' nothing to place yet.
        If btnOk Is Nothing Then
            Return
        End If
        ' 8 pixels at 96 DPI, scaled: 12 at 144 DPI.
        Dim gap = CInt(8 * DeviceDpiOf(Me) / 96.0)

        ' An empty label gets no height, so it takes no room.
        Dim fitLabel As Action(Of Label) =
            Sub(lbl As Label)
                ' Height is the wrapped text height plus half the gap. With a 402-wide note at 144
                ' DPI the gap is 12, so 6 is added.
                lbl.Height = If(lbl.Text = "", 0, TextRenderer.MeasureText(lbl.Text, lbl.Font, New Size(lbl.Width, Integer.MaxValue), TextFormatFlags.WordBreak).Height + gap \ 2)
            End Sub
        fitLabel(lblFastCopyNote)
        fitLabel(lblTrial)

        ' The error sits below the trial note, or in its place when there is none.
        lblTrial.Top = lblFastCopyNote.Bottom + gap
        ' With no trial text the error takes the trial note's place.
        lblError.Top = If(lblTrial.Height > 0, lblTrial.Bottom + gap, lblTrial.Top)
        ' The buttons only ever move down. Once the notes have pushed them lower, a later, shorter
        ' note does not move them back up.
        Dim buttonTop = Math.Max(btnOk.Top, lblError.Bottom + gap)
        If buttonTop <> btnOk.Top Then
            Dim delta As Integer = buttonTop - btnOk.Top
            btnOk.Top += delta
            btnClose.Top += delta
            ' The form grows by the same amount, so the buttons stay inside it.
            ClientSize = New Size(ClientSize.Width, ClientSize.Height + delta)
        End If
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        FitBottomNotes()
    End Sub

    ' WM_DPICHANGED is watched here rather than in OnDpiChanged, which Mono's forms lack.
    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        ' Measure again once the new DPI has been applied.
        If m.Msg = &H2E0 Then BeginInvoke(New Action(Sub() FitBottomNotes()))
    End Sub

    Private Sub UpdateFastCopy()
        ' Fast copy is only possible without the overlay and at the original size.
        Dim possible = Not chkOverlay.Checked AndAlso cboSize.SelectedIndex = 0
        fastCopyPossible = possible
        ' With AutoCheck off, clicks do not tick the box while fast copy isn't possible. Export
        ' also checks fastCopyPossible.
        chkFastCopy.AutoCheck = possible
        chkFastCopy.ForeColor = If(possible, Color.White, Color.FromArgb(120, 135, 150))
        chkFastCopy.Cursor = If(possible, Cursors.Default, Cursors.No)

        If chkOverlay.Checked Then
            lblFastCopyNote.Text = "Not with the overlay: putting the overlay into the picture means re-encoding it."
        ElseIf cboSize.SelectedIndex <> 0 Then
            lblFastCopyNote.Text = "Only at the original size: making the video smaller means re-encoding it."
        Else
            lblFastCopyNote.Text = "Quick, and the picture is untouched. The cut falls on the nearest keyframe, so the export may start a moment early."
        End If

        ' When fast copy becomes possible again it is ticked by default; while it stays
        ' possible the user's choice is kept.
        If Not possible Then
            chkFastCopy.Checked = False
        ElseIf fastCopyWasPossible Is Nothing OrElse Not fastCopyWasPossible.Value Then
            chkFastCopy.Checked = True
        End If
        fastCopyWasPossible = possible
        ' Before the handle exists, OnLoad does the fitting at the real DPI.
        If IsHandleCreated Then
            FitBottomNotes()
        End If
    End Sub

    ''' <summary>
    ''' This form stays open, so the video keeps playing under it, and this timer reads the
    ''' position the whole time. That way the dialog always knows which lap you are on.
    ''' </summary>
    Private Sub OnTick(sender As Object, e As EventArgs)
        Dim position = currentVideoSeconds()

        Dim idx As Integer, lapAlpha As Double
        ' Subtracting the offset turns video time into telemetry time, the reverse of the export
        ' arithmetic.
        If data IsNot Nothing AndAlso data.GetLapAt(position - offset, idx, lapAlpha) Then
            rbLap.Text = If(idx = 0, "The out lap", $"The current lap (lap {idx})")
            rbLap.Enabled = True
        Else
            rbLap.Text = If(data Is Nothing, "The current lap (needs a linked session)", "The current lap (the video isn't on a lap right now)")
            rbLap.Enabled = False
            ' A current-lap choice that is no longer possible falls back to the whole video.
            If rbLap.Checked Then rbWhole.Checked = True
        End If

        If Not startLocked Then
            startSeconds = Math.Max(0.0, position)
            SetText(txtStart, FormatClock(startSeconds))
            ' An end left before a moving start goes back to the end of the video rather than
            ' giving a negative length.
            If Not endLocked AndAlso endSeconds < startSeconds Then endSeconds = videoLength
            SetText(txtLength, FormatLength(endSeconds - startSeconds))
        ElseIf Not endLocked Then
            ' Once the start is locked, the end follows the video but never falls before the
            ' start.
            endSeconds = Math.Max(startSeconds, position)
            SetText(txtEnd, FormatClock(endSeconds))
            SetText(txtLength, FormatLength(endSeconds - startSeconds))
        End If
    End Sub

    Private Sub OnStartButton(sender As Object, e As EventArgs)
        rbCustom.Checked = True
        startLocked = True
        startSeconds = Math.Max(0.0, currentVideoSeconds())
        SetText(txtStart, FormatClock(startSeconds))
        ' A start at or past a set end begins a new selection: the end comes back to the
        ' start and follows the video again.
        If endLocked AndAlso endSeconds > startSeconds Then
            SetText(txtLength, FormatLength(endSeconds - startSeconds))
        Else
            endLocked = False
            endSeconds = startSeconds
            SetText(txtEnd, FormatClock(endSeconds))
            SetText(txtLength, FormatLength(0))
        End If
    End Sub

    Private Sub OnEndButton(sender As Object, e As EventArgs)
        rbCustom.Checked = True
        If Not startLocked Then
            ' Setting the end first locks the start at the time in its box, or at 0 if that
            ' can't be read.
            startLocked = True
            ' When parsing fails, startSeconds is untouched, so it is set to 0 here.
            If Not TryParseClock(txtStart.Text, startSeconds) Then startSeconds = 0
        End If
        endLocked = True
        endSeconds = Math.Max(startSeconds, currentVideoSeconds())
        SetText(txtEnd, FormatClock(endSeconds))
        SetText(txtLength, FormatLength(endSeconds - startSeconds))
    End Sub

    ''' <summary>Typed a length, so hold the start fixed and end it that far along.</summary>
    Private Sub OnLengthTyped(sender As Object, e As EventArgs)
        If updatingText Then
            Return
        End If
        Dim typedLength As Double
        ' Read with the invariant culture, so only a dot is a decimal point. Text that cannot be
        ' read, or a length of zero or less, changes nothing.
        If Not Double.TryParse(txtLength.Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, typedLength) OrElse typedLength <= 0 Then
            Return
        End If
        rbCustom.Checked = True
        If Not startLocked Then
            startLocked = True
            startSeconds = Math.Max(0.0, currentVideoSeconds())
        ElseIf Not TryParseClock(txtStart.Text, startSeconds) Then
            startSeconds = Math.Max(0.0, currentVideoSeconds())
        End If
        endLocked = True
        ' The end is capped at the length of the video. A start of 170 with 30 typed in a
        ' 180-second video ends at 180.
        endSeconds = Math.Min(videoLength, startSeconds + typedLength)
        SetText(txtEnd, FormatClock(endSeconds))
    End Sub

    Private Sub SetText(box As TextBox, value As String)
        ' An unchanged box is left alone, so the 150 ms tick doesn't rewrite text that is already
        ' right.
        If box.Text <> value Then
            updatingText = True
            ' Finally clears the flag even if a TextChanged handler throws, so later typing is
            ' still seen as typing.
            Try : box.Text = value : Finally : updatingText = False : End Try
        End If
    End Sub

    Private Sub PopulateLaps()
        ' Without telemetry the list is empty, so the combos stay empty and the lap range is
        ' disabled.
        Dim laps = If(data IsNot Nothing, data.LapStarts, New List(Of Double))
        Dim curIdx As Integer, curAlpha As Double
        Dim onLap As Boolean = data IsNot Nothing AndAlso data.GetLapAt(currentVideoSeconds() - offset, curIdx, curAlpha)
        rbLap.Text = If(onLap, If(curIdx = 0, "The out lap", $"The current lap (lap {curIdx})"),
               If(data Is Nothing, "The current lap (needs a linked session)", "The current lap (the video isn't on a lap right now)"))
        rbLap.Enabled = onLap
        ' With no lap under the video, the dialog opens on the custom section.
        If onLap Then rbLap.Checked = True Else rbCustom.Checked = True

        ' The fastest lap is computed once on construction, the telemetry does not change.
        If fastestLap > 0 Then
            ' Only a fastestLap above 0 enables this choice. It is used as an index into laps, so
            ' it must be below laps.Count.
            rbFastest.Text = $"The fastest lap (lap {fastestLap}, {FormatLap(LapEnd(fastestLap) - laps(fastestLap))})"
            rbFastest.Enabled = True
        Else
            rbFastest.Text = If(data Is Nothing, "The fastest lap (needs a linked session)", "The fastest lap (no complete laps)")
            rbFastest.Enabled = False
        End If

        For i = 0 To laps.Count - 1
            Dim txt = (If(i = 0, "Out lap", $"Lap {i}")) & $"  ({FormatLap(LapEnd(i) - laps(i))})"
            cboFrom.Items.Add(txt)
            cboTo.Items.Add(txt)
        Next
        If laps.Count > 0 Then
            ' With no current lap the range starts at lap 1, or at the out lap if that is the only
            ' lap.
            Dim sel = If(onLap, curIdx, Math.Min(1, laps.Count - 1))
            cboFrom.SelectedIndex = sel
            cboTo.SelectedIndex = sel
        Else
            rbLaps.Enabled = False : cboFrom.Enabled = False : cboTo.Enabled = False
        End If
    End Sub

    Private Function LapEnd(i As Integer) As Double
        ' The last lap ends at the end of the telemetry.
        Return If(i + 1 >= data.LapStarts.Count, data.DurationSeconds, data.LapStarts(i + 1))
    End Function

    Private Sub OnExportClicked(sender As Object, e As EventArgs)
        lblError.Text = ""
        Dim startSec, durSec As Double, fileTag As String
        If rbLap.Checked Then
            Dim idx As Integer, alpha As Double
            ' The position is read again at click time, because the video may have left the lap
            ' since the last tick.
            If Not data.GetLapAt(currentVideoSeconds() - offset, idx, alpha) Then
                lblError.Text = "The video isn't on a lap right now."
                Return
            End If
            ' Telemetry times plus the sync offset give video times. The clip starts
            ' LapPaddingSeconds early and runs as long past the end of the lap.
            startSec = data.LapStarts(idx) + offset - LapPaddingSeconds
            ' The 6 is twice LapPaddingSeconds, for the padding before and after the lap, and has
            ' to change along with that constant. For a lap from 100 to 190 in the telemetry with
            ' an offset of 12, the clip starts at 109 and runs 96 seconds.
            durSec = LapEnd(idx) - data.LapStarts(idx) + 6
            fileTag = If(idx = 0, "outlap", $"lap{idx}")
        ElseIf rbFastest.Checked Then
            startSec = data.LapStarts(fastestLap) + offset - LapPaddingSeconds
            durSec = LapEnd(fastestLap) - data.LapStarts(fastestLap) + 6
            fileTag = $"fastest_lap{fastestLap}"
        ElseIf rbLaps.Checked Then
            Dim f As Integer = cboFrom.SelectedIndex, t As Integer = cboTo.SelectedIndex
            startSec = data.LapStarts(f) + offset - LapPaddingSeconds
            durSec = LapEnd(t) - data.LapStarts(f) + 6
            fileTag = If(f = t, If(f = 0, "outlap", $"lap{f}"), $"laps{f}-{t}")
        ElseIf rbCustom.Checked Then
            Dim s, eEnd As Double
            If Not TryParseClock(txtStart.Text, s) OrElse Not TryParseClock(txtEnd.Text, eEnd) Then
                lblError.Text = "Enter times like 1:23.5 (minutes:seconds)."
                Return
            End If
            ' The end must be more than half a second past the start.
            If eEnd <= s + 0.5 Then
                lblError.Text = "The end must be after the start. Move the video past the start, then set the end."
                Return
            End If
            startSec = s
            durSec = eEnd - s
            fileTag = "clip"
        Else
            ' The whole video is sent as start 0 and duration 0, with no file tag except the size.
            startSec = 0
            durSec = 0
            fileTag = ""
        End If
        If startSec < 0 Then
            ' A clip that would start before the video is cut at 0 and shortened by the same
            ' amount, so its end stays where it was. A start of -2 with 96 seconds becomes a start
            ' of 0 with 94 seconds. A zero duration, as for the whole video, is left at zero.
            If durSec > 0 Then durSec += startSec
            startSec = 0
        End If
        ' A start within the last half second of the video is refused.
        If startSec >= videoLength - 0.5 Then
            lblError.Text = "That part of the video doesn't exist: check the sync and the lap."
            Return
        End If

        Dim outW = 0
        Select Case cboSize.SelectedIndex
            Case 1 : outW = 1920 : fileTag &= "_1080p"
            ' Width 0 keeps the original size. For the whole video the tag starts empty, so
            ' "_720p" becomes "720p" once the leading underscore is trimmed.
            Case 2 : outW = 1280 : fileTag &= "_720p"
            Case 3 : outW = 854 : fileTag &= "_480p"
        End Select

        Dim choice As New ExportChoice With {
            .StartSeconds = startSec, .DurationSeconds = durSec, .FileTag = fileTag.TrimStart("_"c),
            .OutputWidth = outW, .IncludeOverlay = chkOverlay.Checked, .FastCopy = fastCopyPossible AndAlso chkFastCopy.Checked}

        ' The timer stops before Close so no tick reads the player after the choice is made. The
        ' event is raised last, so subscribers run with the dialog already closed.
        tick.Stop()
        Close()
        RaiseEvent ExportChosen(choice)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        tick.Stop()
        tick.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

#Region "Time helpers"
    ''' <summary>
    ''' Parses m:ss.f, h:mm:ss.f or plain seconds.
    ''' </summary>
    ''' <returns>
    ''' True if parsing succeeded, false otherwise.
    ''' </returns>
    Private Shared Function TryParseClock(clockText As String, ByRef seconds As Double) As Boolean
        Dim total As Double = 0
        Dim parts As String() = clockText.Trim().Split(":"c)
        For Each p In parts
            Dim segment As Double
            ' Each colon-separated part multiplies the total so far by 60. So "1:23.5" gives 83.5
            ' and "1:02:03" gives 3723. A part of 60 or more is still accepted: "1:75" gives 135.
            ' Empty or negative parts fail, and seconds is then left unchanged.
            If Not Double.TryParse(p, NumberStyles.Float, CultureInfo.InvariantCulture, segment) OrElse segment < 0 Then
                Return False
            End If
            total = total * 60.0 + segment
        Next

        seconds = total
        Return parts.Length > 0
    End Function

    Private Shared Function FormatClock(seconds As Double) As String
        Dim t = TimeSpan.FromSeconds(Math.Max(0.0, seconds))
        If t.TotalHours >= 1 Then
            ' Tenths are cut off, not rounded: 83.57 shows as "1:23.5", and 3723 shows as
            ' "1:02:03.0".
            Return $"{CInt(Math.Floor(t.TotalHours))}:{t.Minutes:00}:{t.Seconds:00}.{t.Milliseconds \ 100}"
        End If
        Return $"{t.Minutes}:{t.Seconds:00}.{t.Milliseconds \ 100}"
    End Function

    Private Shared Function FormatLength(seconds As Double) As String
        ' One decimal place at most, rounded, with the invariant culture so OnLengthTyped can read
        ' it back: 12.34 gives "12.3" and 12.0 gives "12".
        Return Math.Max(0.0, seconds).ToString("0.#", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function FormatLap(seconds As Double) As String
        Dim t = TimeSpan.FromSeconds(Math.Max(0.0, seconds))
        ' Minutes are not limited to 59, and hundredths are cut off: 95.237 gives "1:35.23".
        Return $"{CInt(Math.Floor(t.TotalMinutes))}:{t.Seconds:00}.{t.Milliseconds \ 10:00}"
    End Function
#End Region

#Region "Control construction"
    Private Shared Function MakeButton(caption As String, position As Point, buttonWidth As Integer, primary As Boolean) As Button
        Dim b = New Button() With {
            .Text = caption,
            .Location = position,
            .Size = New Size(buttonWidth, 36),
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .UseVisualStyleBackColor = False
        }
        If primary Then
            b.BackColor = Color.FromArgb(245, 158, 11) : b.ForeColor = Color.Black : b.FlatAppearance.BorderColor = Color.FromArgb(245, 158, 11)
        Else
            b.BackColor = Color.FromArgb(33, 48, 64) : b.ForeColor = Color.White : b.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)
        End If
        Return b
    End Function

#End Region
End Class
