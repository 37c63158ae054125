''' <summary>
''' Shown when an export succeeds. Play the file, reveal it, copy it to the clipboard for
''' pasting into a chat or email, or open a video site, so the user can send/post it.
''' Nothing here posts anywhere automatically; it only makes sharing the local file easy.
''' </summary>
Public Class frmExportDone
    Inherits Form

    Private ReadOnly videoPath As String
    Private ReadOnly lblStatus As Label
    Private ReadOnly btnDone As Button
    ' Margin left below the bottom-most row; set once the rows are laid out on Load
    ' and reused by FitHeight.
    Private bottomGap As Integer
    ' Above this size mail systems usually refuse the attachment; above the second it's
    ' too big for most chat apps too.
    Private Const EmailLimitBytes As Long = 20L * 1024 * 1024
    ''' <summary>
    ''' The L suffix keeps the arithmetic in Long, because 2 * 1024 * 1024 * 1024 overflows
    ''' Integer. The limits are 20,971,520 bytes and 2,147,483,648 bytes.
    ''' </summary>
    Private Const ChatLimitBytes As Long = 2L * 1024 * 1024 * 1024

    ''' <summary>
    ''' path is the exported file. When lengthSeconds is zero or negative, the length is left
    ''' out of the details line.
    ''' </summary>
    Public Sub New(path As String, lengthSeconds As Double)
        MyBase.New()
        videoPath = path
        Text = "Export finished"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(560, 400)

        Dim muted As Color = Color.FromArgb(167, 183, 198)
        Dim accent As Color = Color.FromArgb(245, 158, 11)
        ' Labels wrap to the window width; 512 here is the content width for the
        ' (unscaled) design size above: 560 less the 24-pixel margins.
        Dim textWidth As New Size(512, 0)
        Dim fileSize As Long = 0
        ' If the file can't be read, fileSize stays 0. The size is then left out of the
        ' details, and no size advice is added to the copy tip.
        Try : fileSize = New IO.FileInfo(path).Length : Catch : End Try

        Dim lblTitle As New Label() With {
            .Text = "Your video is ready",
            .Font = New Font("Segoe UI", 15, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(24, 14)}

        ' The export details in one quiet line, and the folder underneath so the user can
        ' see where the file lives.
        Dim details As New List(Of String) From {IO.Path.GetFileName(path)}
        If lengthSeconds > 0 Then details.Add(OverlayExporter.FormatLength(lengthSeconds))
        If fileSize > 0 Then details.Add(frmTrimConfirm.FormatBytes(fileSize))
        Dim lblDetails As New Label() With {
            .Text = String.Join("  " & ChrW(183) & "  ", details),
            .Font = New Font("Segoe UI", 10),
            .MaximumSize = textWidth, .AutoSize = True,
            .Location = New Point(24, 50)}
        Dim lblFolder As New Label() With {
            .Text = IO.Path.GetDirectoryName(path),
            .Font = New Font("Segoe UI", 9), .ForeColor = muted,
            .MaximumSize = textWidth, .AutoSize = True}

        Dim btnPlay As Button = MakeButton("Play it", 110, True)
        Dim btnReveal As Button = MakeButton("Show in Explorer", 150, False)
        AddHandler btnPlay.Click, AddressOf PlayVideo
        AddHandler btnReveal.Click, AddressOf ShowInExplorer

        ' One clear way to share, with upload sites as alternatives.
        Dim lblSend As New Label() With {
            .Text = "Send it to your coach or a friend",
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = accent, .AutoSize = True}
        Dim btnCopy As Button = MakeButton("Copy the video", 150, False)
        AddHandler btnCopy.Click, Sub() CopyVideo(fileSize)
        Dim tipText As String = "Then paste it (Ctrl+V) into WhatsApp, Messenger, Teams or an email."
        ' The larger limit must be tested first. Otherwise a file over 2 GB would get the
        ' milder "too big for email" advice.
        If fileSize > ChatLimitBytes Then
            tipText &= " At " & frmTrimConfirm.FormatBytes(fileSize) & " it's too big for email and most chat apps: upload it below instead."
        ElseIf fileSize > EmailLimitBytes Then
            tipText &= " At " & frmTrimConfirm.FormatBytes(fileSize) & " it's too big for most email, but chat apps usually take it."
        End If
        Dim lblCopyTip As New Label() With {
            .Text = tipText, .Font = New Font("Segoe UI", 9), .ForeColor = muted,
            .MaximumSize = New Size(350, 0), .AutoSize = True}

        Dim btnYouTube As Button = MakeButton("YouTube", 110, False)
        Dim btnDriveWeb As Button = MakeButton("Google Drive", 120, False)
        Dim btnOneDrive As Button = MakeButton("OneDrive", 110, False)
        AddHandler btnYouTube.Click, Sub() Upload("https://www.youtube.com/upload", "YouTube", "Choose Unlisted so only people with the link can see it.")
        AddHandler btnDriveWeb.Click, Sub() Upload("https://drive.google.com/drive/my-drive", "Google Drive", "Then right-click it there and choose Share to get a link.")
        Dim btnPhotos As Button = MakeButton("Google Photos", 130, False)
        AddHandler btnPhotos.Click, Sub() Upload("https://photos.google.com/", "Google Photos", "Then open it there and choose Share to get a link.")
        AddHandler btnOneDrive.Click, Sub() UploadOneDrive()

        ' The upload explanation wraps at the full content width.
        Dim lblUpload As New Label() With {
            .Text = "Upload it and send a link instead: best for big files, and easy to watch on a phone. This opens the site in your browser and shows the video in Explorer, ready to drag in.",
            .Font = New Font("Segoe UI", 9), .ForeColor = muted,
            .MaximumSize = textWidth, .AutoSize = True}

        lblStatus = New Label() With {
            .Text = "", .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = accent,
            .MaximumSize = New Size(380, 0), .AutoSize = True}
        ' Done is both AcceptButton and CancelButton, so Enter and Esc both close the dialog
        ' with OK.
        btnDone = MakeButton("Done", 100, False)
        btnDone.DialogResult = DialogResult.OK
        AcceptButton = btnDone
        CancelButton = btnDone

        Controls.AddRange({lblTitle, lblDetails, lblFolder,
            btnPlay, btnReveal,
            lblSend, btnCopy, lblCopyTip, lblUpload, btnYouTube, btnDriveWeb, btnPhotos, btnOneDrive,
            lblStatus, btnDone})

        ' Wrapped text now fits the real font, so place every row and let the window grow to
        ' fit exactly: nothing below the buttons is clipped.
        AddHandler Load, Sub()
                             ' Spacing scales with the monitor DPI. At 96 DPI pad is 14 and
                             ' half a pad is 7; at 144 DPI pad is 21 and half a pad is 10.
                             Dim pad As Integer = CInt(14 * DeviceDpiOf(Me) / 96.0)
                             Dim x0 As Integer = lblTitle.Left
                             lblDetails.Top = lblTitle.Bottom + pad \ 2
                             lblFolder.Location = New Point(x0, lblDetails.Bottom + 2)
                             Dim y As Integer = lblFolder.Bottom + pad
                             Row(x0, y, pad, btnPlay, btnReveal)
                             lblSend.Location = New Point(x0, btnPlay.Bottom + pad + pad \ 2)
                             btnCopy.Location = New Point(x0, lblSend.Bottom + pad \ 2)
                             ' The tip gets the width left to the right of Copy, less the
                             ' right margin. For example, with a 560 width, x0 24, Copy ending
                             ' at 174 and pad 14, that is 560 - 24 - 188 = 348.
                             lblCopyTip.MaximumSize = New Size(ClientSize.Width - x0 - (btnCopy.Right + pad), 0)
                             ' The tip is centred vertically on the Copy button.
                             lblCopyTip.Location = New Point(btnCopy.Right + pad, btnCopy.Top + (btnCopy.Height - lblCopyTip.Height) \ 2)
                             ' A tip taller than the button would start above it, so it is
                             ' top-aligned with the button instead.
                             If lblCopyTip.Top < btnCopy.Top Then
                                 lblCopyTip.Top = btnCopy.Top
                             End If
                             ' The next row starts below whichever of the button and the tip
                             ' reaches lower.
                             lblUpload.Location = New Point(x0, Math.Max(btnCopy.Bottom, lblCopyTip.Bottom) + pad)
                             Row(x0, lblUpload.Bottom + pad \ 2, pad, btnYouTube, btnDriveWeb, btnPhotos, btnOneDrive)
                             ' OneDrive is the last button in the Row call, so its bottom is
                             ' the bottom of the last wrapped line.
                             y = btnOneDrive.Bottom + pad + pad \ 2
                             btnDone.Location = New Point(ClientSize.Width - x0 - btnDone.Width, y)
                             lblStatus.MaximumSize = New Size(btnDone.Left - pad - x0, 0)
                             lblStatus.Location = New Point(x0, y)
                             ' FitHeight uses bottomGap. Before Load runs, bottomGap is still
                             ' 0.
                             bottomGap = pad + pad \ 2
                             FitHeight()
                         End Sub
    End Sub

    ''' <summary>
    ''' Lays the buttons in rows that wrap onto another line at the window's edge (rather than
    ''' spilling off the right), so the dialog absorbs a larger zoom by growing downward, not
    ''' sideways.
    ''' </summary>
    Private Sub Row(x0 As Integer, y As Integer, gap As Integer, ParamArray buttons As Button())
        ' A button goes on a new line only when the current line already holds one (x > x0).
        ' So a button wider than the window is still placed, at the left margin. The y step
        ' uses the height of the button that wraps.
        Dim x As Integer = x0
        For Each button In buttons
            If x > x0 AndAlso x + button.Width > ClientSize.Width - x0 Then
                x = x0
                y = button.Height + y + gap \ 2
            End If
            button.Location = New Point(x, y)
            x = button.Right + gap \ 2
        Next
    End Sub

    ''' <summary>The click hands the screen over to another program, so this window and its
    ''' owner stop being topmost.</summary>
    Private Sub LetOthersInFront()
        ' This is cleared on the owner too. Otherwise a topmost owner would still cover the
        ' player, Explorer or the browser.
        TopMost = False
        If Owner IsNot Nothing Then Owner.TopMost = False
    End Sub

    Private Sub PlayVideo()
        LetOthersInFront()
        Try
            ExternalLinks.Open(videoPath)
        Catch ex As Exception
            Say("Couldn't play it: " & ex.Message)
        End Try
    End Sub

    Private Sub ShowInExplorer()
        LetOthersInFront()
        Try
            ' On Windows, Explorer opens with the file selected; elsewhere the file's folder opens
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Process.Start("explorer.exe", $"/select,""{videoPath}""")
            Else
                ExternalLinks.Open(IO.Path.GetDirectoryName(videoPath))
            End If
        Catch ex As Exception
            Say("Couldn't open Explorer: " & ex.Message)
        End Try
    End Sub

    Private Sub CopyVideo(size As Long)
        Try
            Dim files As New Collections.Specialized.StringCollection()
            files.Add(videoPath)
            ' A file drop list puts the file itself on the clipboard, so pasting attaches the
            ' video rather than its path as text.
            Clipboard.SetFileDropList(files)
            Say("Copied. Now paste it (Ctrl+V) into a chat or an email.")
        Catch ex As Exception
            Say("Couldn't copy it: " & ex.Message)
        End Try
    End Sub

    Private Sub Upload(url As String, site As String, tip As String)
        LetOthersInFront()
        Try
            ' The browser opens first and Explorer second, so the Explorer window is in front,
            ' ready to drag from. If the browser fails to open, Explorer is not opened.
            ExternalLinks.Open(url)
            ShowInExplorer()
            Say($"Drag the video from Explorer into {site}. {tip}")
        Catch ex As Exception
            Say($"Couldn't open {site}: " & ex.Message)
        End Try
    End Sub

    ' If the export already lives inside a OneDrive folder, show it in Explorer so the user
    ' can share it from there; otherwise open OneDrive and let the user drag it in.
    Private Sub UploadOneDrive()
        ' Each variable is checked in this order. Any that are unset or empty are skipped.
        For Each root In {"OneDrive", "OneDriveConsumer", "OneDriveCommercial"}
            Dim location As String = Environment.GetEnvironmentVariable(root)
            If String.IsNullOrEmpty(location) Then Continue For
            ' The trailing backslash stops a sibling folder sharing the prefix from matching.
            ' For example, root D:\OneDrive must not match D:\OneDriveBackup\clip.mp4. The
            ' comparison ignores case, as Windows paths do.
            If IO.Path.GetFullPath(videoPath).StartsWith(
                    IO.Path.GetFullPath(location).TrimEnd("\"c) & "\",
                    StringComparison.OrdinalIgnoreCase) Then
                ShowInExplorer()
                Say("It's already in your OneDrive. Right-click it in Explorer and choose Share to send a link.")
                Return
            End If
        Next
        Upload("https://onedrive.live.com/", "OneDrive", "Then right-click it there and choose Share to get a link.")
    End Sub

    ''' <summary>
    ''' The status label auto-sizes, so a longer message can wrap to more lines. The window is
    ''' refitted after every change.
    ''' </summary>
    Private Sub Say(text As String)
        lblStatus.Text = text
        FitHeight()
    End Sub

    ' Keeps the status line from clipping at the bottom, and keeps a uniform margin under
    ' the last row of buttons. If a status message wraps to a second line, the window grows.
    Private Sub FitHeight()
        ' The height follows whichever is lower, the Done button or the status text, so a
        ' status that wraps past Done is not clipped.
        ClientSize = New Size(ClientSize.Width,
            Math.Max(btnDone.Bottom, lblStatus.Bottom) + bottomGap)
    End Sub

    ''' <summary>
    ''' width is a minimum. GrowOnly lets the button widen for longer text or a larger font but
    ''' never shrink below width. Row reads the actual widths.
    ''' </summary>
    Private Shared Function MakeButton(text As String, width As Integer, primary As Boolean) As Button
        Dim btn As New Button() With {
            .Text = text, .Size = New Size(width, 36), .MinimumSize = New Size(width, 36),
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowOnly, .Padding = New Padding(8, 0, 8, 0),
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
