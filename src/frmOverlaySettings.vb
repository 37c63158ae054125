''' <summary>Settings panel opened by right-clicking the overlay. Edits the given style;
''' fires StyleChanged so every open overlay updates live, and leaves the final result in Result
''' once it closes.</summary>
Public Class frmOverlaySettings

    ''' <summary>
    ''' The settings being edited. Changed writes every control value into it, StyleChanged passes
    ''' it on, and Result returns it.
    ''' </summary>
    Private ReadOnly style As OverlaySettings
    ''' <summary>
    ''' Telemetry is used only to decide whether the channel and reference-lap buttons are enabled,
    ''' and it is handed to the channel picker.
    ''' </summary>
    Private ReadOnly data As TelemetryData

    ''' <summary>
    ''' Called with this form as its argument when "Choose lap..." is clicked. When it is Nothing,
    ''' that button stays disabled.
    ''' </summary>
    Private ReadOnly chooseReference As Func(Of Form, Task)
    ''' <summary>
    ''' Changed exits while this is True. ConfigureSizeSlider raises it while it resets the size
    ''' slider, because setting Minimum, Maximum or Value can fire ValueChanged and re-enter
    ''' Changed.
    ''' </summary>
    Private loading As Boolean = True

    ''' <summary>
    ''' The layout whose size range and stored size the size slider currently shows. Changed saves
    ''' the slider value to this layout and reconfigures the slider when the chosen layout differs
    ''' from it.
    ''' </summary>
    Private sliderLayout As OverlayLayout
    ''' <summary>
    ''' Set only by Cancel's Click handler, so OnFormClosing can tell a Cancel close apart from
    ''' every other way of closing.
    ''' </summary>
    Private cancelClicked As Boolean

    ''' <summary>
    ''' Raised after each user edit, once the settings already hold the new values.
    ''' </summary>
    Public Event StyleChanged(updated As OverlaySettings)
    Public ReadOnly Property Result As OverlaySettings
        Get
            Return style
        End Get
    End Property

    ''' <summary>
    ''' Controls are positioned in several passes, and later absolute positions override earlier
    ''' offsets. Settings are copied into the controls while loading is True, and the change
    ''' handlers are attached only at the end.
    ''' </summary>
    Public Sub New(initial As OverlaySettings, telemetry As TelemetryData, Optional chooseReferenceLap As Func(Of Form, Task) = Nothing)
        style = initial : data = telemetry : chooseReference = chooseReferenceLap
        Text = "Overlay settings" : StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False
        ShowInTaskbar = False : BackColor = Color.FromArgb(11, 21, 32) : ForeColor = Color.White
        AutoScaleDimensions = New SizeF(96, 96) : AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(520, 778)

        Dim title As New Label With {.Text = "Overlay settings", .Font = New Font("Segoe UI", 15, FontStyle.Bold),
            .Location = New Point(24, 8), .Size = New Size(412, 32)}
        Dim lblUnits As New Label With {.Text = "Speed units", .Location = New Point(24, 217), .AutoSize = True}
        Dim lblShow As New Label With {.Text = "Show", .Location = New Point(24, 256), .Size = New Size(412, 22)}
        For Each L As Label In {lblOpacity, lblSize, lblShow, lblUnits}
            L.Font = New Font("Segoe UI", 10) : L.ForeColor = Color.FromArgb(167, 183, 198)
        Next
        For Each C In {chkG, chkMap, chkLaps, chkPedals, chkSteer, chkExtras, chkFelt, chkDelta, chkMinMax, chkGear, rbKmh, rbMph}
            C.Font = New Font("Segoe UI", 10) : C.ForeColor = Color.White
        Next
        ' The channel and reference-lap controls need at least one channel. A missing telemetry
        ' object, missing channels or an empty channel list disables them.
        Dim hasChannels As Boolean = data IsNot Nothing AndAlso data.Channels IsNot Nothing AndAlso data.Channels.Count > 0
        btnChannels = MakeButton("Channels...", New Point(24, 474), 140, False)
        btnChannels.Enabled = hasChannels
        AddHandler btnChannels.Click, AddressOf OnChannelsClicked
        Dim lblChan As New Label With {
            .Text = If(hasChannels, "Pick the channels for pedals, steering, gear and other readouts.", "Open a video that is linked to a session to choose its channels."),
            .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(120, 135, 150), .Location = New Point(176, 474), .Size = New Size(262, 56)}
        btnReference = MakeButton("Choose lap...", New Point(290, 462), 146, False)
        ' The reference button also needs a callback to run.
        btnReference.Enabled = hasChannels AndAlso chooseReference IsNot Nothing
        AddHandler btnReference.Click, AddressOf OnReferenceClicked
        Dim lblLayout As New Label With {.Text = "Layout", .Location = New Point(24, 48), .AutoSize = True, .Font = New Font("Segoe UI", 10), .ForeColor = Color.FromArgb(167, 183, 198)}
        cmbLayout.Font = New Font("Segoe UI", 10)
        cmbLayout.Items.AddRange(New Object() {"Clean and easy", "Sprint dash", "Pro dash", "Wide strip", "Side column"})
        ' Shifts controls down 64 pixels to make room for the layout row. Most of these positions
        ' are reassigned further below.
        For Each C As Control In {lblOpacity, trkOpacity, lblSize, trkSize, lblUnits, rbKmh, rbMph, lblShow, chkG, chkMap, chkLaps, chkPedals, chkSteer, chkExtras, chkFelt, chkDelta, chkMinMax, btnReference}
            C.Top += 64
        Next
        chkDelta.Top += 26 : btnReference.Top += 26
        For Each C As Control In {btnChannels, lblChan} : C.Top += 124 : Next

        Dim lblHint As New Label With {
            .Text = If(telemetry IsNot Nothing,
                "Drag the overlay to move it, or drag an edge or corner to resize it. Right-click it to open these settings.",
                "Turn the overlay on (More menu) to see changes as you make them."),
            .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(120, 135, 150),
            .Location = New Point(24, 654), .Size = New Size(412, 56)}
        Dim ok As Button = MakeButton("OK", New Point(24, 722), 110, True)
        Dim cancel As Button = MakeButton("Cancel", New Point(146, 722), 110, False)
        ok.DialogResult = DialogResult.OK
        ' Cancel's result is set in its Click, after cancelClicked: Mono closes the form for a
        ' button's DialogResult before the Click handlers run.
        AddHandler cancel.Click, Sub()
                                     cancelClicked = True
                                     DialogResult = DialogResult.Cancel
                                 End Sub
        AcceptButton = ok : CancelButton = cancel
        Controls.AddRange(New Control() {title, lblLayout, cmbLayout, chkDelta, btnReference, lblOpacity, trkOpacity, lblSize, trkSize,
                                         lblUnits, rbKmh, rbMph, lblShow, chkG, chkMap, chkLaps, chkPedals, chkSteer, chkExtras, chkFelt,
                                         chkMinMax, chkGear, btnChannels, lblChan, lblHint, ok, cancel})
        ' Only controls exactly 412 pixels wide are widened. The title, the Show label and the
        ' hint label are created at that width.
        For Each c As Control In Controls
            If c.Width = 412 Then c.Width += 60
        Next
        cmbLayout.Width += 60
        btnReference.Left += 60
        lblChan.Width += 60
        For Each r As RadioButton In New RadioButton() {rbKmh, rbMph}
            r.AutoSize = False : r.Size = New Size(90, 30) : r.Top -= 3
        Next
        ' Tighten the sliders so the "Panel transparency" and "Size" titles have breathing room above them.
        For Each s As TrackBar In New TrackBar() {trkOpacity, trkSize}
            s.AutoSize = False : s.Height = 40
        Next
        ' Shorter labels so they fit the half-width columns on one line.
        chkG.Text = "G-force circle (5 s peaks)"
        chkLaps.Text = "Lap, last and best lap"
        chkPedals.Text = "Throttle and brake"
        chkSteer.Text = "Steering wheel"
        chkExtras.Text = "Other readouts"
        chkFelt.Text = "Reverse G-circle (felt force)"
        chkMinMax.Text = "Min / max speed"
        chkDelta.Text = "Delta to a reference lap"
        ' Spread the form out so the controls aren't cramped together.
        title.Top = 8
        lblLayout.Top = 52 : cmbLayout.Top = 48
        lblOpacity.Top = 90 : trkOpacity.Top = 112
        lblSize.Top = 154 : trkSize.Top = 176
        lblUnits.Top = 226 : rbKmh.Top = 222 : rbMph.Top = 222
        lblShow.Top = 266
        ' Two columns of settings: visual on the left, data readouts on the right.
        Dim leftC As CheckBox() = {chkG, chkMap, chkLaps, chkPedals, chkSteer}
        Dim rightC As CheckBox() = {chkGear, chkExtras, chkFelt, chkMinMax}
        For i = 0 To leftC.Length - 1 : leftC(i).SetBounds(24, 292 + i * 30, 240, 28) : Next
        For i = 0 To rightC.Length - 1 : rightC(i).SetBounds(276, 292 + i * 30, 240, 28) : Next
        chkDelta.SetBounds(24, 442, 240, 28)
        btnReference.SetBounds(276, 440, 200, btnReference.Height)
        lblChan.AutoSize = False : lblHint.AutoSize = False
        ' Stacking works out as follows: channels at 482, hint at 536, OK and Cancel at 590. The
        ' client height then becomes 590 + 34 + 18 = 642.
        btnChannels.Top = 482
        lblChan.SetBounds(176, btnChannels.Top - 2, 320, 44)
        lblHint.SetBounds(24, btnChannels.Top + 54, 472, 44)
        ok.Top = lblHint.Top + 54 : cancel.Top = ok.Top
        ClientSize = New Size(ClientSize.Width, ok.Bottom + 18)
        ' Keep the slider captions on top of the sliders.
        lblOpacity.BringToFront() : lblSize.BringToFront()

        ' Opacity is converted from a fraction to a percent and clamped to 15..100. For example,
        ' 0.07 gives 7, which becomes 15, and 1.2 gives 100.
        trkOpacity.Value = Math.Max(15, Math.Min(100, CInt(style.Opacity * 100)))
        ' Must run before UpdateLabels, which reads the sliderLayout this sets.
        ConfigureSizeSlider()
        chkG.Checked = style.ShowGCircle : chkMap.Checked = style.ShowMap : chkLaps.Checked = style.ShowLaps
        chkPedals.Checked = style.ShowPedals : chkSteer.Checked = style.ShowSteering : chkGear.Checked = style.ShowGear : chkExtras.Checked = style.ShowExtras
        chkFelt.Checked = style.FeltForce : chkDelta.Checked = style.ShowDelta : chkMinMax.Checked = style.ShowMinMax
        ' The combo index is taken to equal the OverlayLayout value. Changed casts it back the
        ' same way, so the item order must match the enum.
        cmbLayout.SelectedIndex = CInt(style.Layout) : ApplyLayoutEnabling()
        ' Both radio buttons are set here, but only rbMph's CheckedChanged is handled, since
        ' switching units changes rbMph's state either way.
        rbMph.Checked = style.UseMph : rbKmh.Checked = Not style.UseMph
        UpdateLabels()
        ' Handlers are attached after this point, so filling the controls above raises no
        ' StyleChanged.
        loading = False
        AddHandler trkOpacity.ValueChanged, AddressOf Changed
        AddHandler trkSize.ValueChanged, AddressOf Changed
        AddHandler chkG.CheckedChanged, AddressOf Changed
        AddHandler chkMap.CheckedChanged, AddressOf Changed
        AddHandler chkLaps.CheckedChanged, AddressOf Changed
        AddHandler chkPedals.CheckedChanged, AddressOf Changed
        AddHandler chkSteer.CheckedChanged, AddressOf Changed
        AddHandler chkGear.CheckedChanged, AddressOf Changed
        AddHandler chkExtras.CheckedChanged, AddressOf Changed
        AddHandler chkFelt.CheckedChanged, AddressOf Changed
        AddHandler chkDelta.CheckedChanged, AddressOf Changed
        AddHandler chkMinMax.CheckedChanged, AddressOf Changed
        AddHandler cmbLayout.SelectedIndexChanged, AddressOf Changed
        AddHandler rbMph.CheckedChanged, AddressOf Changed
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Any close not started by Cancel is reported as OK. For example, the title-bar close
        ' button would otherwise give Cancel, and here it keeps the edits as an OK result.
        If Not cancelClicked AndAlso DialogResult <> DialogResult.OK Then DialogResult = DialogResult.OK
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub UpdateLabels()
        lblOpacity.Text = $"Panel transparency: {trkOpacity.Value}% solid"
        ' For example, a slider at 30 on a layout sized by height reads "Size: 30% of the video
        ' height".
        lblSize.Text = $"Size: {trkSize.Value}% of the video {If(OverlaySettings.SizedByHeight(sliderLayout), "height", "width")}"
    End Sub

    Private Sub ConfigureSizeSlider()
        ' The caller's value is restored afterwards. From the constructor loading stays True, and
        ' from Changed it returns to False.
        Dim wasLoading = loading
        loading = True
        Try
            sliderLayout = style.Layout
            Dim lo As Integer, hi As Integer
            OverlaySettings.SizeLimits(sliderLayout, lo, hi)
            ' An upper limit of 50 from SizeLimits is capped at 45 on the slider.
            If hi = 50 Then hi = 45
            ' Ranges wider than 40 get ticks every 10, and others every 5. For example, 10..45
            ' spans 35, so it gets ticks every 5.
            trkSize.Minimum = lo : trkSize.Maximum = hi : trkSize.TickFrequency = If(hi - lo > 40, 10, 5)
            ' The stored size is rounded by CInt and clamped into the slider's range, so an
            ' out-of-range stored size is shown at the nearest limit.
            trkSize.Value = Math.Max(lo, Math.Min(hi, CInt(style.GetLayoutSize(sliderLayout))))
        Finally
            loading = wasLoading
        End Try
    End Sub

    Private Sub Changed(sender As Object, e As EventArgs)
        If loading Then Exit Sub
        ' Every control is copied into the settings on any single change, not just the sender's
        ' control.
        style.Opacity = trkOpacity.Value / 100.0
        ' Runs before the layout switch below, so the slider value is saved to the previously
        ' shown layout. ConfigureSizeSlider then loads the new layout's own range and size.
        style.SetLayoutSize(sliderLayout, trkSize.Value)
        style.ShowGCircle = chkG.Checked : style.ShowMap = chkMap.Checked : style.ShowLaps = chkLaps.Checked
        style.ShowPedals = chkPedals.Checked : style.ShowSteering = chkSteer.Checked : style.ShowGear = chkGear.Checked : style.ShowExtras = chkExtras.Checked
        style.FeltForce = chkFelt.Checked : style.ShowDelta = chkDelta.Checked : style.ShowMinMax = chkMinMax.Checked
        ' SelectedIndex is -1 when nothing is selected, and in that case the current layout is
        ' kept.
        If cmbLayout.SelectedIndex >= 0 Then style.Layout = CType(cmbLayout.SelectedIndex, OverlayLayout)
        If style.Layout <> sliderLayout Then ConfigureSizeSlider()
        ApplyLayoutEnabling()
        style.UseMph = rbMph.Checked
        UpdateLabels()
        RaiseEvent StyleChanged(style)
    End Sub

    ' The speedo overlay owns its whole visual style, so the picture toggles don't apply to it.
    Private Sub ApplyLayoutEnabling()
        Dim speedo = style.Layout = OverlayLayout.MyChron5
        ' Only the enabled state changes. The checked values and the stored Show settings are left
        ' as they are.
        chkG.Enabled = Not speedo : chkMap.Enabled = Not speedo : chkLaps.Enabled = Not speedo : chkPedals.Enabled = Not speedo
    End Sub

    Private Sub OnChannelsClicked(sender As Object, e As EventArgs)
        ' The picker starts from the current channel choice, and style.Channels is replaced only
        ' when it returns OK.
        Using dlg As New frmChannelPicker(data, style.Channels)
            ' Matches this dialog's TopMost so the picker can sit above it.
            dlg.TopMost = TopMost
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                style.Channels = dlg.Result
                ' Choosing extra channels turns on "Other readouts". If the box was unchecked, its
                ' CheckedChanged runs Changed, which raises StyleChanged. If it was already
                ' checked, no event is raised here.
                If style.Channels.Extras.Count > 0 Then chkExtras.Checked = True
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Primary buttons get an amber fill with black text. All others get a dark fill with white
    ''' text and a lighter border.
    ''' </summary>
    Private Shared Function MakeButton(text As String, location As Point, width As Integer, primary As Boolean) As Button
        Dim b As New Button With {.Text = text, .Location = location, .Size = New Size(width, 34),
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .UseVisualStyleBackColor = False}
        If primary Then
            b.BackColor = Color.FromArgb(245, 158, 11) : b.ForeColor = Color.Black
            b.FlatAppearance.BorderColor = Color.FromArgb(245, 158, 11)
        Else
            b.BackColor = Color.FromArgb(33, 48, 64) : b.ForeColor = Color.White
            b.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)
        End If
        Return b
    End Function

    Private Async Sub OnReferenceClicked(sender As Object, e As EventArgs)
        ' As an Async Sub, the dialog keeps handling messages while the callback's task runs.
        If chooseReference IsNot Nothing Then Await chooseReference(Me)
    End Sub
End Class
