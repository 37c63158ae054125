''' <summary>
''' A small dialog asking whether to download a newer release. "Download" returns
''' Yes, "Remind me later" returns Cancel and "Skip this version" returns No.
''' </summary>
Public Class frmUpdateAvailable

    ''' <summary>
    ''' Builds every control in code. Vertical positions run from nextY, so the dialog grows with
    ''' the number of notes and shrinks when there are none.
    ''' </summary>
    Public Sub New(current As Version, info As UpdateInfo)
        Text = "TalvaLin update"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        ' Coordinates below are written for 96 DPI and scaled by AutoScaleMode.Dpi.
        AutoScaleDimensions = New SizeF(96.0!, 96.0!)
        AutoScaleMode = AutoScaleMode.Dpi

        Dim subtleColor = Color.FromArgb(167, 183, 198)

        Dim title As New Label With {.Text = "A new version of TalvaLin is available", .Font = New Font("Segoe UI", 15, FontStyle.Bold), .Location = New Point(24, 16), .Size = New Size(472, 32)}

        ' A blank release date leaves out the whole suffix.
        Dim releasedText = If(String.IsNullOrWhiteSpace(info.Released), "", $"  ·  released {info.Released}")
        Dim versionLabel As New Label With {.Text = $"Version {info.Version}{releasedText}", .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = Color.FromArgb(245, 158, 11), .Location = New Point(24, 56), .Size = New Size(472, 24)}

        Dim currentLabel As New Label With {.Text = $"You have version {current}.", .Font = New Font("Segoe UI", 10), .ForeColor = subtleColor, .Location = New Point(24, 82), .Size = New Size(472, 22)}

        ' Release notes - the first few, one per line, each cut to 160 characters.
        Dim noteLines = (If(info.Notes, New List(Of String)())).Where(Function(n) Not String.IsNullOrWhiteSpace(n)).Take(8).Select(Function(n) "•  " & If(n.Length > 160, n.Substring(0, 160) & "…", n)).ToList()

        ' A 24 px header plus 24 px per line, so three notes take 96 px.
        Dim notesAreaHeight As Integer = If(noteLines.Count = 0, 0, 24 + noteLines.Count * 24)
        ' 118 leaves a 14 px gap under currentLabel, which ends at 82+22=104.
        Dim nextY As Integer = 16 + 102 ' below the title, version and current lines

        If noteLines.Count > 0 Then
            Dim notesHeader As New Label With {.Text = "What's new", .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold), .ForeColor = subtleColor, .Location = New Point(24, nextY), .Size = New Size(472, 22)}
            Dim notes As New Label With {.Text = String.Join(vbCrLf, noteLines), .Font = New Font("Segoe UI", 10), .Location = New Point(24, nextY + 24), .Size = New Size(472, noteLines.Count * 24 + 8)}
            Controls.AddRange({notesHeader, notes})
            ' With three notes, nextY becomes 118+96+16=230. The buttons then sit at 238 and the
            ' client height is 294, while with no notes they are 126 and 182.
            nextY += notesAreaHeight + 16
        End If

        ' Buttons sit immediately below the notes (or below the current line when
        ' there are none).
        Dim buttonTop As Integer = nextY + 8
        Dim downloadButton = MakeButton("Download", New Point(24, buttonTop), 130, True)
        Dim later = MakeButton("Remind me later", New Point(166, buttonTop), 150, False)
        Dim skip = MakeButton("Skip this version", New Point(328, buttonTop), 150, False)
        downloadButton.DialogResult = DialogResult.Yes
        later.DialogResult = DialogResult.Cancel
        skip.DialogResult = DialogResult.No
        ' Enter returns Yes. Esc maps to "Remind me later" (Cancel), not to Skip, so dismissing
        ' the dialog never skips a version.
        AcceptButton = downloadButton
        CancelButton = later
        Controls.AddRange({title, versionLabel, currentLabel, downloadButton, later, skip})

        ' 64 is the 8 px gap, the 36 px button height and a 20 px bottom margin.
        ClientSize = New Size(520, nextY + 64)
    End Sub

    Private Shared Function MakeButton(caption As String, buttonLocation As Point, buttonWidth As Integer, primary As Boolean) As Button
        ' UseVisualStyleBackColor is False so the BackColor set below actually shows. The primary
        ' button is amber with black text and the others are dark.
        Dim b As New Button With {.Text = caption, .Location = buttonLocation, .Size = New Size(buttonWidth, 36), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .UseVisualStyleBackColor = False}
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
