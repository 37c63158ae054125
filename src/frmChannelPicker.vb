''' <summary>
''' Lets the user map logger channels to telemetry roles and extra readouts. A
''' chosen channel overrides the best-guess automatic detection by name.
''' </summary>
Public Class frmChannelPicker
    Inherits Form

    ''' <summary>One row of the form: where its dropdown is and what each choice means.</summary>
    Private Class Row
        ''' <summary>
        ''' Values runs parallel to Combo.Items. Values(i) is what choosing item i means: "" for
        ''' automatic, "-" for None, otherwise the channel's Name.
        ''' </summary>
        Public Combo As ComboBox
        Public Values As New List(Of String)
    End Class

    ''' <summary>
    ''' Rows are added in creation order, the four roles first and then the readouts, so Result can
    ''' read them back by position.
    ''' </summary>
    Private ReadOnly rows As New List(Of Row)
    Private ReadOnly channels As List(Of ChannelInfo)
    ' How many rows there are for each kind, used when reading the result back.
    Private Const RoleCount As Integer = 4
    ''' <summary>
    ''' Both counts drive the constructor's loops and Result, so indices 0 to 3 are roles and 4 to 6
    ''' are readouts.
    ''' </summary>
    Private Const ExtraCount As Integer = 3

    Public ReadOnly Property Result As ChannelMapping
        Get
            ' One row per role in fixed order: throttle, brake, steering, gear.
            Dim m As New ChannelMapping()
            ' Roles keep the raw value, so "" leaves detection automatic and "-" records an
            ' explicit None, unlike the readouts below.
            m.Throttle = ValueOf(0)
            m.Brake = ValueOf(1)
            m.Steering = ValueOf(2)
            m.Gear = ValueOf(3)
            For i As Integer = 0 To ExtraCount - 1
                Dim v As String = ValueOf(RoleCount + i)
                ' A blank, "None", or unselected choice is simply not carried across.
                If v <> "-" AndAlso v <> "" Then m.Extras.Add(v)
            Next
            Return m
        End Get
    End Property

    ''' <summary>
    ''' Returns "" when the combo has no selection (index -1) or the index falls outside Values;
    ''' Result treats that as automatic for a role and as nothing for a readout.
    ''' </summary>
    Private Function ValueOf(index As Integer) As String
        Dim r As Row = rows(index)
        Dim i As Integer = r.Combo.SelectedIndex
        Return If(i >= 0 AndAlso i < r.Values.Count, r.Values(i), "")
    End Function

    Public Sub New(telemetry As TelemetryData, current As ChannelMapping)
        ' Missing telemetry gives an empty channel list. Channels are sorted by name ignoring
        ' case, so every dropdown lists them in the same order.
        channels = (If(telemetry?.Channels, New List(Of ChannelInfo)())).OrderBy(Function(c) c.Name, StringComparer.OrdinalIgnoreCase).ToList()
        ' A missing mapping is replaced by an empty one, so every row starts on its default
        ' choice.
        current = If(current, New ChannelMapping())

        Text = "Choose channels"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(560, 492)

        Dim soft As Color = Color.FromArgb(167, 183, 198)
        Dim title As New Label() With {.Text = "Choose channels", .Font = New Font("Segoe UI", 15, FontStyle.Bold), .Location = New Point(24, 14), .Size = New Size(512, 32)}
        Dim intro As New Label() With {.Text = "Loggers name their channels differently, so TalvaLin makes a best guess by name. Choose a different channel if the guess is wrong.", .Font = New Font("Segoe UI", 9.5F), .ForeColor = soft, .Location = New Point(24, 50), .Size = New Size(512, 44)}
        Controls.AddRange(New Control() {title, intro})

        ' Rows stack 40 pixels apart from y = 104. After the roles y is 264, the readout note sits
        ' at 272, and the readouts run from 302 to 422, so the buttons land at 434 and the final
        ' height is 486.
        Dim y As Integer = 104

        Dim roleNames As String() = {"Throttle pedal", "Brake", "Steering angle", "Gear"}
        ' With no telemetry every automatic name is Nothing, and each role row reads "Automatic:
        ' none found".
        Dim autos As String() = {telemetry?.AutoThrottleChannel, telemetry?.AutoBrakeChannel,
                                 telemetry?.AutoSteeringChannel, telemetry?.AutoGearChannel}
        Dim selected As String() = {current.Throttle, current.Brake, current.Steering, current.Gear}

        For i As Integer = 0 To RoleCount - 1
            AddRow(roleNames(i), y, True, autos(i), selected(i))
            y += 40
        Next

        y += 8
        Dim extrasNote As New Label() With {.Text = "Other readouts: show any channel's value (for example lambda)", .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold), .ForeColor = soft, .Location = New Point(24, y), .Size = New Size(512, 22)}
        Controls.Add(extrasNote)
        y += 30
        For i As Integer = 0 To ExtraCount - 1
            ' Readout rows beyond the saved Extras get a blank selection, which AddRow shows as
            ' None.
            Dim sel As String = If(i < current.Extras.Count, current.Extras(i), "")
            AddRow($"Readout {i + 1}", y, False, Nothing, sel)
            y += 40
        Next

        Dim ok = MakeButton("OK", New Point(24, y + 12), 110, True)
        Dim cancel = MakeButton("Cancel", New Point(146, y + 12), 110, False)
        ok.DialogResult = DialogResult.OK
        cancel.DialogResult = DialogResult.Cancel
        AcceptButton = ok
        CancelButton = cancel
        Controls.AddRange(New Control() {ok, cancel})
        ' Replaces the earlier placeholder size with one that fits the rows actually laid out.
        ClientSize = New Size(560, y + 64)
    End Sub

    Private Sub AddRow(caption As String, y As Integer, isRole As Boolean, autoName As String, selected As String)
        Dim captionLabel As New Label() With {.Text = caption, .Font = New Font("Segoe UI", 10), .ForeColor = Color.White, .Location = New Point(24, y + 4), .Size = New Size(130, 24)}
        Dim combo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 9.5F), .Location = New Point(160, y), .Size = New Size(376, 28), .DropDownWidth = 460}
        Dim newRow As New Row() With {.Combo = combo}

        ' Role rows get an extra first item, so None is index 1 for them but index 0 for readout
        ' rows.
        If isRole Then
            combo.Items.Add("Automatic: " & If(String.IsNullOrEmpty(autoName), "none found", autoName))
            newRow.Values.Add("")
        End If
        combo.Items.Add("None")
        newRow.Values.Add("-")

        ' Defaults to the first item: Automatic for a role, None for a readout. A role saved as
        ' "-" starts on None instead.
        Dim idx As Integer = 0
        If isRole AndAlso selected = "-" Then idx = 1

        For Each c As ChannelInfo In channels
            combo.Items.Add(c.ToString() & If(c.IsGps, "  (from GPS)", ""))
            newRow.Values.Add(c.Name)
            ' Names match after Norm and ignoring case, so a saved "Throttle_Pos" matches a
            ' channel named "throttle pos", and the row then stores the channel's own spelling. If
            ' several channels match, the last in sorted order wins. Items.Count - 1 is the item
            ' just added, which is also its index in Values.
            If Not String.IsNullOrEmpty(selected) AndAlso selected <> "-" AndAlso String.Equals(Norm(c.Name), Norm(selected), StringComparison.OrdinalIgnoreCase) Then
                idx = combo.Items.Count - 1
            End If
        Next

        combo.SelectedIndex = idx
        rows.Add(newRow)
        Controls.Add(captionLabel)
        Controls.Add(combo)
    End Sub

    ''' <summary>
    ''' Strips only spaces and underscores; case is handled by the caller's comparison.
    ''' </summary>
    Private Shared Function Norm(channelName As String) As String
        Return channelName.Replace(" ", "").Replace("_", "")
    End Function

    ''' <summary>
    ''' Works like CreateButton in the About dialog, but takes a width and sets no hover or pressed
    ''' colours.
    ''' </summary>
    Private Shared Function MakeButton(caption As String, position As Point, buttonWidth As Integer, primary As Boolean) As Button
        Dim b = New Button() With {.Text = caption, .Location = position, .Size = New Size(buttonWidth, 34), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .UseVisualStyleBackColor = False}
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
End Class
