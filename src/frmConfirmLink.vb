''' <summary>
''' Asks before linking a video to a session.
''' When the video is already linked, the dialog also names the linked session.
''' </summary>
Public Class frmConfirmLink
    Inherits Form

    ''' <summary>
    ''' Builds a fixed-size dialog whose answer comes back only through DialogResult: Yes means link
    ''' to the open session, OK means the caller should let the user choose a different session, and
    ''' Cancel means do nothing. An empty existingText means no link exists yet, so the warning row
    ''' is left out.
    ''' </summary>
    Public Sub New(videoName As String, sessionText As String, existingText As String)
        MyBase.New()
        Text = "Link video to session"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        ' The height follows the row layout below. Without a warning the buttons sit at 164 + 48 =
        ' 212 and end at 248, so 262 leaves 14 pixels. With a warning, y becomes 202, the buttons
        ' end at 286, and 292 leaves 6.
        ClientSize = New Size(520, If(existingText = "", 262, 292))

        Dim muted As Color = Color.FromArgb(167, 183, 198)

        Dim lblQuestion As New Label() With {.Text = "Link this video to the open session?", .Font = New Font("Segoe UI", 15, FontStyle.Bold), .Location = New Point(24, 14), .Size = New Size(472, 32)}

        Dim lblVideoCaption As New Label() With {.Text = "VIDEO", .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold), .ForeColor = muted, .Location = New Point(24, 62), .AutoSize = True}
        Dim lblVideo As New Label() With {.Text = videoName, .Font = New Font("Segoe UI", 10.5F), .Location = New Point(24, 80), .Size = New Size(472, 24), .AutoEllipsis = True}
        Dim lblSessionCaption As New Label() With {.Text = "RACE STUDIO SESSION", .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold), .ForeColor = muted, .Location = New Point(24, 112), .AutoSize = True}
        Dim lblSession As New Label() With {.Text = sessionText, .Font = New Font("Segoe UI", 10.5F), .Location = New Point(24, 130), .Size = New Size(472, 24), .AutoEllipsis = True}

        ' y is the top of the next row. The warning row, when present, pushes the note and the
        ' buttons down.
        Dim y As Integer = 164
        Dim lblExisting As Label = Nothing
        If existingText <> "" Then
            lblExisting = New Label() With {
                .Text = "This video is currently linked to: " & existingText,
                .Font = New Font("Segoe UI", 9),
                .ForeColor = Color.FromArgb(245, 180, 90),
                .Location = New Point(24, y),
                .Size = New Size(472, 34)}
            ' The warning label's 34-pixel height plus a 4-pixel gap.
            y += 38
        End If

        Dim lblNote As New Label() With {.Text = "Only link them if this video was recorded during that session. Overlays use the linked session's data.", .Font = New Font("Segoe UI", 9), .ForeColor = muted, .Location = New Point(24, y), .Size = New Size(472, 36)}

        ' All three buttons pass False, so they share the dark style, and they sit 48 pixels below
        ' the note's top.
        Dim btnLink As Button = MakeButton("Link them", New Point(24, y + 48), 130, False)
        Dim btnChange As Button = MakeButton("Choose a different session...", New Point(166, y + 48), 230, False)
        Dim btnCancel As Button = MakeButton("Cancel", New Point(408, y + 48), 88, False)
        btnLink.DialogResult = DialogResult.Yes
        ' "Choose a different session" returns OK rather than Yes, so a caller that only checks
        ' for Yes will not link on it.
        btnChange.DialogResult = DialogResult.OK
        btnCancel.DialogResult = DialogResult.Cancel
        ' Escape and the title-bar close both give Cancel. No AcceptButton is set, so Enter does
        ' not pick an answer.
        CancelButton = btnCancel

        Controls.AddRange({lblQuestion, lblVideoCaption, lblVideo, lblSessionCaption, lblSession, lblNote, btnLink, btnChange, btnCancel})
        ' Added on its own because lblExisting stays Nothing when there is no existing link.
        If lblExisting IsNot Nothing Then Controls.Add(lblExisting)
    End Sub

    ''' <summary>
    ''' Every button is 36 pixels tall. primary picks the amber fill with black text instead of the
    ''' dark fill with white text.
    ''' </summary>
    Private Shared Function MakeButton(text As String, location As Point, width As Integer, primary As Boolean) As Button
        Dim btn As New Button() With {
            .Text = text, .Location = location, .Size = New Size(width, 36),
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .UseVisualStyleBackColor = False}
        If primary Then
            btn.BackColor = Color.FromArgb(245, 158, 11)
            btn.ForeColor = Color.Black
            btn.FlatAppearance.BorderColor = Color.FromArgb(245, 158, 11)
        Else
            btn.BackColor = Color.FromArgb(33, 48, 64)
            btn.ForeColor = Color.White
            btn.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)
        End If
        Return btn
    End Function
End Class
