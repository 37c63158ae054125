''' <summary>
''' Shows a modal dialog for picking which lap the delta is measured against, returning the choice
''' through Mode (0 fastest of this session, 1 a lap from this session, 2 a lap from another
''' session, 3 progressive best), LapNumber and OtherSession. The constructor lists the current
''' session's laps, restores the caller's previous choice or falls back to the fastest lap, and
''' wires the handlers. The "Choose session..." button calls the injected pickSession delegate,
''' reads the chosen file on a background task and fills the second lap list through
''' ShowOtherSession. When the dialog closes with OK, OnClosing keeps it open until a lap-based
''' choice actually has a lap selected.
''' </summary>
Public Class frmReferenceLap
    Inherits Form

    Private ReadOnly current As TelemetryData
    Private ReadOnly pickSession As Func(Of Form, Task(Of SessionInfo))

    Private ReadOnly rbBest As New RadioButton With {.AutoSize = False, .Location = New Point(24, 64), .Size = New Size(432, 24)}
    Private ReadOnly rbProgressive As New RadioButton With {.Text = "The best lap so far (progressive)", .AutoSize = False, .Location = New Point(24, 98), .Size = New Size(432, 24)}
    Private ReadOnly lblProgressive As New Label With {.Text = "Each lap is compared with the quickest lap before it, so the reference moves on every time you go faster.", .Location = New Point(48, 122), .Size = New Size(408, 36)}
    Private ReadOnly rbThis As New RadioButton With {.Text = "A lap from this session:", .AutoSize = False, .Location = New Point(24, 166), .Size = New Size(432, 24)}
    Private ReadOnly cmbThis As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(48, 194), .Size = New Size(280, 28)}
    Private ReadOnly rbOther As New RadioButton With {.Text = "A lap from another session:", .AutoSize = False, .Location = New Point(24, 240), .Size = New Size(432, 24)}
    Private ReadOnly btnChoose As Button
    Private ReadOnly lblOther As New Label With {.Location = New Point(48, 310), .Size = New Size(408, 40)}
    Private ReadOnly cmbOther As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(48, 354), .Size = New Size(280, 28)}
    Private ReadOnly lblStatus As New Label With {.Location = New Point(24, 396), .Size = New Size(432, 22)}

    Private otherData As TelemetryData
    Private ReadOnly thisLaps As New List(Of Integer)
    Private ReadOnly otherLaps As New List(Of Integer)

    ''' <summary>
    ''' Progressive is tested first, and the nested If maps the other buttons to 2, 1 or 0, so any
    ''' state where no lap-based button is checked reads as 0.
    ''' </summary>
    Public ReadOnly Property Mode As Integer
        Get
            If rbProgressive.Checked Then Return 3
            Return If(rbOther.Checked, 2, If(rbThis.Checked, 1, 0))
        End Get
    End Property

    ''' <summary>
    ''' The combo items are added in step with thisLaps and otherLaps, so an item's index maps
    ''' straight to its lap number. It returns 0 for modes 0 and 3, and also when nothing is
    ''' selected.
    ''' </summary>
    Public ReadOnly Property LapNumber As Integer
        Get
            If rbThis.Checked AndAlso cmbThis.SelectedIndex >= 0 Then Return thisLaps(cmbThis.SelectedIndex)
            If rbOther.Checked AndAlso cmbOther.SelectedIndex >= 0 Then Return otherLaps(cmbOther.SelectedIndex)
            Return 0
        End Get
    End Property

    Public ReadOnly Property OtherSessionFile As String
        Get
            Return If(otherData Is Nothing, "", otherData.SourcePath)
        End Get
    End Property

    Public ReadOnly Property OtherSession As TelemetryData
        Get
            Return otherData
        End Get
    End Property

    Public Sub New(telemetry As TelemetryData, mode As Integer, sessionFile As String, lapNumber As Integer, otherSession As TelemetryData, pick As Func(Of Form, Task(Of SessionInfo)))
        current = telemetry
        pickSession = pick
        otherData = otherSession

        Text = "Reference lap"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(480, 508)

        Dim title As New Label With {.Text = "Reference lap for delta", .Font = New Font("Segoe UI", 15, FontStyle.Bold), .Location = New Point(24, 8), .Size = New Size(432, 32)}
        Dim lblSub As New Label With {.Text = "Green means ahead of the reference lap, red means behind.", .Location = New Point(24, 38), .Size = New Size(432, 22), .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(120, 135, 150)}
        btnChoose = MakeButton("Choose session...", New Point(48, 272), 170, False)
        AddHandler btnChoose.Click, AddressOf OnChooseSession

        For Each l In New Control() {rbBest, rbProgressive, rbThis, rbOther, lblOther, lblStatus}
            l.Font = New Font("Segoe UI", 10)
            l.ForeColor = Color.White
        Next
        lblProgressive.Font = New Font("Segoe UI", 9)
        lblProgressive.ForeColor = Color.FromArgb(120, 135, 150)
        lblOther.ForeColor = Color.FromArgb(167, 183, 198)
        lblStatus.ForeColor = Color.FromArgb(245, 158, 11)
        cmbThis.Font = New Font("Segoe UI", 10)
        cmbOther.Font = New Font("Segoe UI", 10)

        Dim fastest = ReferenceLap.FindFastestLap(current)
        ' Only laps 1 through LapStarts.Count - 2 are offered. With 5 lap starts, that is laps 1,
        ' 2 and 3. A lap must also have a duration greater than 10 to be listed.
        For lap = 1 To current.LapStarts.Count - 2
            Dim duration = current.GetLapDuration(lap)
            If duration.HasValue AndAlso duration.Value > 10 Then
                thisLaps.Add(lap)
                cmbThis.Items.Add("Lap " & lap & "   " & OverlayRenderer.FormatLapTime(duration.Value) & If(lap = fastest, "   (fastest)", ""))
            End If
        Next
        ' The lap number and time go into the label only when FindFastestLap returns a value above
        ' 0. Otherwise GetLapDuration(fastest).Value is never evaluated.
        rbBest.Text = If(fastest > 0, "The fastest lap of this session (lap " & fastest & ", " & OverlayRenderer.FormatLapTime(current.GetLapDuration(fastest).Value) & ")", "The fastest lap of this session")
        rbThis.Enabled = thisLaps.Count > 0
        cmbThis.Enabled = thisLaps.Count > 0

        If otherData IsNot Nothing Then ShowOtherSession()
        ' This stays enabled even without a loaded session, so the user can select it and then
        ' load a session with the button. OnClosing blocks OK until that is done.
        rbOther.Enabled = True

        Dim lblInfo As New Label With {.Text = "A lap from another session needs the same track. The two laps are matched by GPS position, so different drivers, days and setups all work.", .Font = New Font("Segoe UI", 9), .ForeColor = Color.FromArgb(120, 135, 150), .Location = New Point(24, 424), .Size = New Size(432, 36)}
        Dim btnOk = MakeButton("OK", New Point(24, 464), 110, True)
        Dim btnCancel = MakeButton("Cancel", New Point(146, 464), 110, False)
        btnOk.DialogResult = DialogResult.OK
        btnCancel.DialogResult = DialogResult.Cancel
        AcceptButton = btnOk
        CancelButton = btnCancel
        Controls.AddRange(New Control() {title, lblSub, rbBest, rbProgressive, lblProgressive, rbThis, cmbThis, rbOther, btnChoose, lblOther, cmbOther, lblStatus, lblInfo, btnOk, btnCancel})

        ' The caller's previous choice is restored only if it can still be honoured. Mode 2 needs
        ' a session passed in, and mode 1 needs the lap to be in thisLaps. Anything else falls
        ' back to the fastest-lap option.
        If mode = 3 Then
            rbProgressive.Checked = True
        ElseIf mode = 2 AndAlso otherData IsNot Nothing Then
            rbOther.Checked = True
            ' If lapNumber is not among otherLaps, SelectLap changes nothing, so the fastest-lap
            ' selection made by ShowOtherSession stays.
            SelectLap(cmbOther, otherLaps, lapNumber)
        ElseIf mode = 1 AndAlso thisLaps.Contains(lapNumber) Then
            rbThis.Checked = True
            cmbThis.SelectedIndex = thisLaps.IndexOf(lapNumber)
        Else
            rbBest.Checked = True
        End If
        ' This pre-selects the fastest lap so the list is never blank. If the fastest lap was
        ' filtered out, IndexOf returns -1 and Math.Max turns that into the first item.
        If cmbThis.SelectedIndex < 0 AndAlso cmbThis.Items.Count > 0 Then cmbThis.SelectedIndex = Math.Max(0, thisLaps.IndexOf(fastest))

        ' These handlers are attached after the initial selections, and the Focused test makes
        ' sure only a user's pick checks the matching radio button. Selections made in code, such
        ' as the one in ShowOtherSession, leave the mode alone.
        AddHandler cmbThis.SelectedIndexChanged, Sub() If cmbThis.Focused Then rbThis.Checked = True
        AddHandler cmbOther.SelectedIndexChanged, Sub() If cmbOther.Focused Then rbOther.Checked = True
        AddHandler FormClosing, AddressOf OnClosing
    End Sub

    Private Shared Sub SelectLap(box As ComboBox, laps As List(Of Integer), lapNumber As Integer)
        Dim i = laps.IndexOf(lapNumber)
        If i >= 0 Then box.SelectedIndex = i
    End Sub

    ''' <summary>
    ''' This rebuilds the list from scratch, clearing both the combo and otherLaps so their indexes
    ''' stay aligned. Loading a second session therefore replaces the first session's laps instead
    ''' of adding to them. The filtering and the fastest-lap default match the current-session list
    ''' built in the constructor.
    ''' </summary>
    Private Sub ShowOtherSession()
        ' When Racer is blank the label reads "Track · Vehicle". Otherwise it reads "Track ·
        ' Racer, Vehicle".
        lblOther.Text = otherData.Track & "  " & ChrW(&HB7) & "  " & If(String.IsNullOrWhiteSpace(otherData.Racer), otherData.Vehicle, otherData.Racer & ", " & otherData.Vehicle)
        cmbOther.Items.Clear()
        otherLaps.Clear()
        Dim fastest = ReferenceLap.FindFastestLap(otherData)
        For lap = 1 To otherData.LapStarts.Count - 2
            Dim duration = otherData.GetLapDuration(lap)
            If duration.HasValue AndAlso duration.Value > 10 Then
                otherLaps.Add(lap)
                cmbOther.Items.Add("Lap " & lap & "   " & OverlayRenderer.FormatLapTime(duration.Value) & If(lap = fastest, "   (fastest)", ""))
            End If
        Next
        If otherLaps.Count > 0 Then cmbOther.SelectedIndex = Math.Max(0, otherLaps.IndexOf(fastest))
    End Sub

    Private Sub OnClosing(sender As Object, e As FormClosingEventArgs)
        ' Only an OK close is checked, so Cancel or the window's close box always closes. Setting
        ' e.Cancel keeps the dialog open and shows the reason in lblStatus.
        If DialogResult <> DialogResult.OK Then Return
        If rbOther.Checked AndAlso (otherData Is Nothing OrElse cmbOther.SelectedIndex < 0) Then
            lblStatus.Text = "Choose a session and a lap first."
            e.Cancel = True
        ElseIf rbThis.Checked AndAlso cmbThis.SelectedIndex < 0 Then
            lblStatus.Text = "Choose a lap first."
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Primary buttons get the amber fill used by lblStatus. The other buttons use the dark panel
    ''' colours.
    ''' </summary>
    Private Shared Function MakeButton(text As String, location As Point, width As Integer, primary As Boolean) As Button
        Dim b As New Button With {.Text = text, .Location = location, .Size = New Size(width, 34), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .UseVisualStyleBackColor = False}
        If primary Then
            b.BackColor = Color.FromArgb(245, 158, 11)
            b.ForeColor = Color.Black
            b.FlatAppearance.BorderColor = Color.FromArgb(245, 158, 11)
        Else
            b.BackColor = Color.FromArgb(33, 48, 64)
            b.ForeColor = Color.White
            b.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)
        End If
        Return b
    End Function

    ''' <summary>
    ''' This is an Async Sub event handler, so the Try/Catch is the only place errors are handled.
    ''' Any exception from the picker or the reader becomes the status message instead of escaping
    ''' to the UI thread. Finally re-enables the button on every exit path, including the early
    ''' Returns.
    ''' </summary>
    Private Async Sub OnChooseSession(sender As Object, e As EventArgs)
        Try
            Dim info = Await pickSession.Invoke(Me)
            ' A Nothing result leaves the previous session and selection untouched.
            If info Is Nothing Then Return
            lblStatus.Text = "Reading the session..."
            btnChoose.Enabled = False
            Dim path = info.SourcePath
            ' The file is read on a background thread so the dialog stays responsive. Execution
            ' returns to the UI thread after the Await before any controls are touched.
            Dim session = Await Task.Run(Function() XrkReader.ReadTelemetry(path, Nothing))
            ' A failed read keeps any session that was loaded earlier, so OtherSession and the lap
            ' list still match each other.
            If session Is Nothing OrElse Not session.IsLoaded Then
                lblStatus.Text = "That session could not be read."
                Return
            End If
            otherData = session
            ShowOtherSession()
            ' Loading a session switches the mode to "another session", since ShowOtherSession has
            ' already selected its fastest lap.
            rbOther.Checked = True
            lblStatus.Text = ""
        Catch ex As Exception
            lblStatus.Text = "That session could not be read."
        Finally
            btnChoose.Enabled = True
        End Try
    End Sub
End Class
