Partial Class frmOverlaySettings
    Inherits Form

    Private ReadOnly trkOpacity As New TrackBar With {.Minimum = 15, .Maximum = 100, .TickFrequency = 10, .Location = New Point(24, 64), .Size = New Size(412, 48)}
    Private ReadOnly trkSize As New TrackBar With {.Minimum = 15, .Maximum = 45, .TickFrequency = 5, .Location = New Point(24, 152), .Size = New Size(412, 48)}
    Private ReadOnly rbKmh As New RadioButton With {.Text = "km/h", .AutoSize = True, .Location = New Point(150, 214)}
    Private ReadOnly rbMph As New RadioButton With {.Text = "mph", .AutoSize = True, .Location = New Point(240, 214)}
    Private ReadOnly chkG As New CheckBox With {.Text = "G-force circle (with 5 second peaks)", .Location = New Point(24, 282), .Size = New Size(412, 24)}
    Private ReadOnly chkMap As New CheckBox With {.Text = "Track map", .Location = New Point(24, 308), .Size = New Size(412, 24)}
    Private ReadOnly chkLaps As New CheckBox With {.Text = "Lap time, last lap and best lap", .Location = New Point(24, 334), .Size = New Size(412, 24)}
    Private ReadOnly chkPedals As New CheckBox With {.Text = "Throttle and brake (if recorded)", .Location = New Point(24, 360), .Size = New Size(412, 24)}
    Private ReadOnly chkSteer As New CheckBox With {.Text = "Steering wheel and gear (if recorded)", .Location = New Point(24, 386), .Size = New Size(412, 24)}
    Private ReadOnly chkExtras As New CheckBox With {.Text = "Other readouts (chosen under Channels)", .Location = New Point(24, 412), .Size = New Size(412, 24)}
    Private ReadOnly chkFelt As New CheckBox With {.Text = "G-circle shows the force you feel (reversed)", .Location = New Point(24, 438), .Size = New Size(412, 24)}
    Private ReadOnly btnChannels As Button
    Private ReadOnly cmbLayout As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(110, 44), .Size = New Size(326, 28)}
    Private ReadOnly chkDelta As New CheckBox With {.Text = "Delta to a reference lap", .Location = New Point(24, 464), .Size = New Size(250, 24)}
    Private ReadOnly chkGear As New CheckBox With {.Text = "Gear", .Location = New Point(24, 400), .Size = New Size(412, 24)}
    Private ReadOnly chkMinMax As New CheckBox With {.Text = "Min speed (last corner) and max speed (last straight)", .Location = New Point(24, 464), .Size = New Size(412, 24)}
    Private ReadOnly btnReference As Button
    Private ReadOnly lblOpacity As New Label With {.Location = New Point(24, 40), .Size = New Size(412, 22)}
    Private ReadOnly lblSize As New Label With {.Location = New Point(24, 128), .Size = New Size(412, 22)}
End Class
