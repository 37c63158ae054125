''' <summary>
''' Shows a fixed-size dark About dialog whose controls are built in code when it loads. It then
''' fills in the running assembly's version, a licence state based on the stored licence key, and a
''' logo found on disk. Load runs BuildUi before LoadContent because LoadContent writes to the
''' labels, the text box and picLogo, which BuildUi creates or positions. The three buttons open
''' help, open the website or close the dialog, with Enter mapped to help and Escape to close.
''' </summary>
Public Class frmAbout
    Private lblTitle As Label
    Private lblTagline As Label
    Private lblVersion As Label
    Private lblLicenceStatus As Label
    Private lblLicenceCaption As Label
    Private txtLicenceKey As TextBox
    Private btnHelp As Button
    Private btnWebsite As Button
    Private btnClose As Button
    Private pnlMain As Panel

    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Copies the owner's TopMost setting so the dialog is not hidden behind an owner that
        ' stays on top; with no owner the form keeps its default.
        If Me.Owner IsNot Nothing Then
            Me.TopMost = Me.Owner.TopMost
        End If

        BuildUi()
        LoadContent()
    End Sub

    Private Sub BuildUi()
        ' BuildUi returns early once the panel exists, so a second Load does not add a duplicate
        ' set of controls and click handlers.
        If pnlMain IsNot Nothing Then Return

        Text = "About TalvaLin"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        ClientSize = New Size(520, 400)

        ' A missing or unreadable icon file is ignored and the form keeps its default icon.
        Try
            Icon = New Icon(IO.Path.Combine(Application.StartupPath, "Images\talvalin-icon.ico"))
        Catch
        End Try

        pnlMain = New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(20), .BackColor = Color.Transparent}
        Controls.Add(pnlMain)
        ' The panel fills the client area, and BringToFront places it at the top of the z-order,
        ' above anything already on the form.
        pnlMain.BringToFront()

        ' picLogo may already exist; if so it is moved into the panel and given the same placement
        ' as a new one, so both paths end with a 96 by 96 zoomed logo at the top left.
        If picLogo Is Nothing Then
            picLogo = New PictureBox() With {.Name = "picLogo", .Location = New Point(20, 20), .Size = New Size(96, 96), .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.Transparent}
        Else
            picLogo.Parent = pnlMain
            picLogo.Location = New Point(20, 20)
            picLogo.Size = New Size(96, 96)
            picLogo.SizeMode = PictureBoxSizeMode.Zoom
            picLogo.BackColor = Color.Transparent
        End If

        ' A newly created picture box has no parent yet and is added here; a reused one was
        ' parented to the panel above, so it is not added twice.
        If picLogo.Parent Is Nothing Then
            pnlMain.Controls.Add(picLogo)
        End If

        lblTitle = New Label() With {.AutoSize = False, .Location = New Point(135, 22), .Size = New Size(330, 38), .Text = "TalvaLin", .Font = New Font("Segoe UI", 20.0F, FontStyle.Bold), .ForeColor = Color.White}
        lblTagline = New Label() With {.AutoSize = False, .Location = New Point(138, 68), .Size = New Size(330, 22), .Text = "Telemetry and video — synchronised.", .Font = New Font("Segoe UI", 10.0F, FontStyle.Regular), .ForeColor = Color.FromArgb(167, 183, 198)}
        lblVersion = New Label() With {.AutoSize = False, .Location = New Point(20, 135), .Size = New Size(250, 24), .Text = "Version", .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular), .ForeColor = Color.FromArgb(167, 183, 198)}
        ' The licence label starts in the amber trial state; LoadContent replaces its text and
        ' colour once the stored key has been read.
        lblLicenceStatus = New Label() With {.AutoSize = False, .Location = New Point(20, 165), .Size = New Size(300, 24), .Text = "Licence: Trial Mode", .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(245, 158, 11)}

        lblLicenceCaption = New Label() With {.AutoSize = False, .Location = New Point(20, 210), .Size = New Size(180, 22), .Text = "Current licence key", .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .ForeColor = Color.White}
        ' Read-only and out of the tab order, so the key can be selected but not edited or reached
        ' with Tab.
        txtLicenceKey = New TextBox() With {.Location = New Point(20, 235), .Size = New Size(475, 28), .ReadOnly = True, .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.FromArgb(22, 35, 50), .ForeColor = Color.White, .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular), .TabStop = False}

        btnHelp = CreateButton("Open Help", New Point(20, 310), True)
        btnWebsite = CreateButton("Website", New Point(150, 310), False)
        btnClose = CreateButton("Close", New Point(375, 310), False)

        AddHandler btnHelp.Click, AddressOf btnHelp_Click
        AddHandler btnWebsite.Click, AddressOf btnWebsite_Click
        AddHandler btnClose.Click, AddressOf btnClose_Click

        pnlMain.Controls.Add(lblTitle)
        pnlMain.Controls.Add(lblTagline)
        pnlMain.Controls.Add(lblVersion)
        pnlMain.Controls.Add(lblLicenceStatus)
        pnlMain.Controls.Add(lblLicenceCaption)
        pnlMain.Controls.Add(txtLicenceKey)
        pnlMain.Controls.Add(btnHelp)
        pnlMain.Controls.Add(btnWebsite)
        pnlMain.Controls.Add(btnClose)
        ' Enter triggers Open Help and Escape triggers Close, which ends the dialog through
        ' btnClose_Click.
        AcceptButton = btnHelp
        CancelButton = btnClose

    End Sub

    ''' <summary>
    ''' Builds a 120 by 36 flat bold button with visual-style colours turned off so BackColor shows.
    ''' Primary buttons get the amber fill also used for trial mode, others a dark slate fill, each
    ''' with its own hover and pressed colours.
    ''' </summary>
    Private Function CreateButton(caption As String, position As Point, primary As Boolean) As Button
        Dim b As New Button() With {
            .Text = caption,
            .Location = position,
            .Size = New Size(120, 36),
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .UseVisualStyleBackColor = False
        }

        If primary Then
            b.BackColor = Color.FromArgb(245, 158, 11)
            b.ForeColor = Color.Black
            b.FlatAppearance.BorderColor = Color.FromArgb(245, 158, 11)
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(255, 176, 32)
            b.FlatAppearance.MouseDownBackColor = Color.FromArgb(230, 145, 5)
        Else
            b.BackColor = Color.FromArgb(33, 48, 64)
            b.ForeColor = Color.White
            b.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(45, 60, 78)
            b.FlatAppearance.MouseDownBackColor = Color.FromArgb(38, 52, 68)
        End If

        Return b
    End Function

    Private Sub LoadContent()
        Dim appVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        If appVersion.Build = 0 Then
            lblVersion.Text = $"Version {appVersion.Major}.{appVersion.Minor}"
        Else
            lblVersion.Text = $"Version {appVersion.Major}.{appVersion.Minor}.{appVersion.Build}"
        End If

        ' An empty or whitespace-only key counts as trial mode; any other text counts as activated
        ' and is shown exactly as stored, with no check of the key made here.
        Dim activationKey As String = LicenseManager.LoadSettingValue("LicenseKey", "")

        If String.IsNullOrWhiteSpace(activationKey) Then
            lblLicenceStatus.Text = "Licence: Trial Mode"
            lblLicenceStatus.ForeColor = Color.FromArgb(245, 158, 11)
            txtLicenceKey.Text = ""
        Else
            lblLicenceStatus.Text = "Licence: Activated"
            lblLicenceStatus.ForeColor = Color.FromArgb(76, 175, 80)
            txtLicenceKey.Text = activationKey
        End If

        LoadLogoSafe()
    End Sub

    Private Sub LoadLogoSafe()
        Try
            ' Disposes any image already in the picture box before replacing it, so a reload does
            ' not keep the old bitmap's resources.
            If picLogo.Image IsNot Nothing Then
                picLogo.Image.Dispose()
                picLogo.Image = Nothing
            End If

            ' Candidates are tried in this order: main logo before tagline logo, and the Images
            ' subfolder before the application folder.
            Dim candidates As String() = {
                IO.Path.Combine(Application.StartupPath, "Images", "rs3videosync-logo-main.png"),
                IO.Path.Combine(Application.StartupPath, "rs3videosync-logo-main.png"),
                IO.Path.Combine(Application.StartupPath, "Images", "rs3videosync-logo-tagline.png"),
                IO.Path.Combine(Application.StartupPath, "rs3videosync-logo-tagline.png")
            }

            ' Only the first file that exists is opened. An exception while opening or decoding it
            ' jumps to the empty Catch, so later candidates are not tried and the logo stays
            ' blank.
            For Each candidate As String In candidates
                If IO.File.Exists(candidate) Then
                    ' The image is cloned while the stream and the decoded image are still open,
                    ' and then both are disposed, so the picture box holds its own Image object.
                    Using fs As New IO.FileStream(candidate, IO.FileMode.Open, IO.FileAccess.Read)
                        Using img As Image = Image.FromStream(fs)
                            picLogo.Image = CType(img.Clone(), Image)
                        End Using
                    End Using
                    Exit For
                End If
            Next
        Catch
        End Try
    End Sub

    Private Sub btnWebsite_Click(sender As Object, e As EventArgs)
        ExternalLinks.OpenWebsite()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Async Sub lets the click handler await OpenHelpPageAsync, returning control to the message
    ''' loop at the await.
    ''' </summary>
    Private Async Sub btnHelp_Click(sender As Object, e As EventArgs)
        Await ExternalLinks.OpenHelpPageAsync()
    End Sub

End Class
