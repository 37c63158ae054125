''' <summary>
''' Shows a licence activation dialog that builds its dark layout in code on first load and fills
''' the key and purchase email from saved settings. Activate trims the key, awaits
''' LicenseManager.ActivateLicenseAsync and turns the returned status into a message. Only a "valid"
''' status saves the key, saves any email and closes the dialog with DialogResult.OK. Resend Email
''' sends the trimmed email to LicenseManager.ResendLicenseEmailAsync and leaves the dialog open.
''' Both async handlers disable their controls while awaiting and turn them back on in Finally.
''' StartupMode must be set before the form loads, because it decides the title, the instruction and
''' the cancel-button wording.
''' </summary>
Public Class frmLicense
    ''' <summary>
    ''' Palette shared by the button styles and the status line: errRed marks failures, okGreen
    ''' marks success and textMuted marks neutral or in-progress text.
    ''' </summary>
    Private ReadOnly bgDark As Color = Color.FromArgb(11, 21, 32)
    Private ReadOnly panelDark As Color = Color.FromArgb(22, 35, 50)
    Private ReadOnly panelMid As Color = Color.FromArgb(33, 48, 64)
    Private ReadOnly borderMid As Color = Color.FromArgb(60, 80, 100)
    Private ReadOnly accent As Color = Color.FromArgb(245, 158, 11)
    Private ReadOnly textMuted As Color = Color.FromArgb(167, 183, 198)
    Private ReadOnly okGreen As Color = Color.FromArgb(76, 175, 80)
    Private ReadOnly errRed As Color = Color.FromArgb(255, 140, 140)
    ''' <summary>
    ''' Also acts as a flag: once it is non-Nothing, BuildUi has already run and will not rebuild
    ''' the layout.
    ''' </summary>
    Private pnlMain As Panel

    ''' <summary>
    ''' Read in both Load and BuildUi, so it must be set before Show or ShowDialog. In either mode
    ''' the cancel button returns DialogResult.Cancel.
    ''' </summary>
    Public Property StartupMode As Boolean = False

    Private Sub frmLicense_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Takes the owner's TopMost setting so that a topmost owner does not cover the dialog.
        If Me.Owner IsNot Nothing Then
            Me.TopMost = Me.Owner.TopMost
        End If

        BuildUi()

        ' These texts replace the defaults that BuildUi sets, so the wording for each mode is
        ' decided here.
        If StartupMode Then
            lblTitle.Text = "Welcome to TalvaLin"
            lblInstruction.Text = "Activate TalvaLin now, or continue in Trial Mode."
            btnCancel.Text = "Continue Trial"
        Else
            lblTitle.Text = "Activate TalvaLin"
            lblInstruction.Text = "Enter your licence key to activate this copy, or request it again using your purchase email."
            btnCancel.Text = "Close"
        End If

        ' A saved value replaces the box text only when it is not blank.
        LoadSavedLicenceKey()
        LoadSavedEmail()
        lblStatus.Text = ""
        lblStatus.ForeColor = textMuted

        ' With no key, the key box gets focus. With a prefilled key, the caret goes to its end
        ' with nothing selected, so typing does not overwrite the saved key.
        If String.IsNullOrWhiteSpace(txtLicenseKey.Text) Then
            txtLicenseKey.Focus()
        Else
            txtLicenseKey.SelectionStart = txtLicenseKey.TextLength
            txtLicenseKey.SelectionLength = 0
        End If
    End Sub

    Private Sub BuildUi()
        ' Guard against a second build, which would clear and re-add the controls again.
        If pnlMain IsNot Nothing Then Exit Sub

        Me.Text = "Activate TalvaLin"
        ' Enter runs the Activate handler and Esc runs the cancel handler.
        Me.AcceptButton = btnActivate
        Me.CancelButton = btnCancel
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.BackColor = bgDark
        Me.ForeColor = Color.White
        Me.ClientSize = New Size(560, 380)
        Me.Font = New Drawing.Font("Segoe UI", 10, FontStyle.Regular)

        ' A missing or unreadable icon file is ignored and the form keeps its default icon.
        Try
            Me.Icon = New Drawing.Icon(System.IO.Path.Combine(Application.StartupPath, "Images\talvalin-icon.ico"))
        Catch
        End Try

        ' Removes every control from the form. The same control instances are then placed inside
        ' pnlMain below, using fixed pixel positions within the 560x380 client area.
        Me.Controls.Clear()

        pnlMain = New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20),
            .BackColor = Color.Transparent
        }
        Me.Controls.Add(pnlMain)

        ' AutoSize is off so the text wraps inside a fixed box. For example, the long instruction
        ' wraps within 500x42.
        lblTitle.AutoSize = False
        lblTitle.Location = New Point(20, 18)
        lblTitle.Size = New Size(320, 34)
        lblTitle.Text = "Activate TalvaLin"
        lblTitle.ForeColor = Color.White
        lblTitle.Font = New Drawing.Font("Segoe UI", 18, FontStyle.Bold)

        lblInstruction.AutoSize = False
        lblInstruction.Location = New Point(20, 58)
        lblInstruction.Size = New Size(500, 42)
        lblInstruction.Text = "Enter your licence key to activate this copy, or request it again using your purchase email."
        lblInstruction.ForeColor = textMuted
        lblInstruction.Font = New Drawing.Font("Segoe UI", 10, FontStyle.Regular)

        lblEmailPrompt.AutoSize = True
        lblEmailPrompt.Location = New Point(20, 122)
        lblEmailPrompt.Text = "Purchase email"
        lblEmailPrompt.ForeColor = Color.White
        lblEmailPrompt.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)

        txtEmail.Location = New Point(20, 146)
        txtEmail.Size = New Size(370, 28)
        txtEmail.BackColor = panelDark
        txtEmail.ForeColor = Color.White
        txtEmail.BorderStyle = BorderStyle.FixedSingle

        btnResend.Location = New Point(400, 144)
        btnResend.Size = New Size(120, 32)
        StyleSecondaryButton(btnResend, "Resend Email")

        lblPrompt.AutoSize = True
        lblPrompt.Location = New Point(20, 192)
        lblPrompt.Text = "Licence key"
        lblPrompt.ForeColor = Color.White
        lblPrompt.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)

        txtLicenseKey.Location = New Point(20, 216)
        txtLicenseKey.Size = New Size(500, 28)
        txtLicenseKey.BackColor = panelDark
        txtLicenseKey.ForeColor = Color.White
        txtLicenseKey.BorderStyle = BorderStyle.FixedSingle

        lblStatusCaption.AutoSize = True
        lblStatusCaption.Location = New Point(20, 262)
        lblStatusCaption.Text = "Status"
        lblStatusCaption.ForeColor = Color.White
        lblStatusCaption.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)

        lblStatus.Location = New Point(20, 286)
        lblStatus.Size = New Size(500, 40)
        lblStatus.Text = ""
        lblStatus.ForeColor = textMuted

        btnActivate.Location = New Point(274, 330)
        btnActivate.Size = New Size(120, 36)
        StylePrimaryButton(btnActivate, "Activate")

        btnCancel.Location = New Point(400, 330)
        btnCancel.Size = New Size(120, 36)
        ' The label is chosen from StartupMode when the layout is built, and Load sets it again
        ' afterwards.
        StyleSecondaryButton(btnCancel, If(StartupMode, "Continue Trial", "Close"))

        pnlMain.Controls.Add(lblTitle)
        pnlMain.Controls.Add(lblInstruction)
        pnlMain.Controls.Add(lblEmailPrompt)
        pnlMain.Controls.Add(txtEmail)
        pnlMain.Controls.Add(btnResend)
        pnlMain.Controls.Add(lblPrompt)
        pnlMain.Controls.Add(txtLicenseKey)
        pnlMain.Controls.Add(lblStatusCaption)
        pnlMain.Controls.Add(lblStatus)
        pnlMain.Controls.Add(btnActivate)
        pnlMain.Controls.Add(btnCancel)
    End Sub

    ''' <summary>
    ''' Accent fill with a lighter hover shade and a darker pressed shade. UseVisualStyleBackColor
    ''' is False so that BackColor is actually drawn.
    ''' </summary>
    Private Sub StylePrimaryButton(btn As Button, text As String)
        btn.Text = text
        btn.BackColor = accent
        btn.ForeColor = Color.Black
        btn.FlatStyle = FlatStyle.Flat
        btn.UseVisualStyleBackColor = False
        btn.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)
        btn.FlatAppearance.BorderColor = accent
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(255, 176, 32)
        btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(230, 145, 5)
    End Sub

    ''' <summary>
    ''' Same flat setup as the primary style but with the panel colour and a mid-tone border, so
    ''' Activate stands out from the other buttons.
    ''' </summary>
    Private Sub StyleSecondaryButton(btn As Button, text As String)
        btn.Text = text
        btn.BackColor = panelMid
        btn.ForeColor = Color.White
        btn.FlatStyle = FlatStyle.Flat
        btn.UseVisualStyleBackColor = False
        btn.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)
        btn.FlatAppearance.BorderColor = borderMid
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(45, 60, 78)
        btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(38, 52, 68)
    End Sub

    Private Sub LoadSavedLicenceKey()
        ' The "" default means a missing setting and a whitespace-only setting are treated the
        ' same, and the box is left untouched.
        Dim savedKey = LicenseManager.LoadSettingValue("LicenseKey", "")
        If Not String.IsNullOrWhiteSpace(savedKey) Then
            txtLicenseKey.Text = savedKey
        End If
    End Sub


    Private Sub LoadSavedEmail()
        Dim savedEmail = LicenseManager.LoadSettingValue("LicenseEmail", "")
        If Not String.IsNullOrWhiteSpace(savedEmail) Then
            txtEmail.Text = savedEmail
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Set explicitly so that a ShowDialog caller sees Cancel whether the button is clicked or
        ' Esc is pressed.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Async Sub btnActivate_Click(sender As Object, e As EventArgs) Handles btnActivate.Click
        ' The trimmed key is the value that is both sent and saved. For example, " ABC " becomes
        ' "ABC".
        Dim key = txtLicenseKey.Text.Trim()

        If key = "" Then
            lblStatus.ForeColor = errRed
            lblStatus.Text = "Please enter your licence key."
            txtLicenseKey.Focus()
            Exit Sub
        End If

        ' Cancel is disabled as well, so the dialog cannot be closed through that button while the
        ' request is pending.
        btnActivate.Enabled = False
        btnCancel.Enabled = False
        txtLicenseKey.Enabled = False
        lblStatus.ForeColor = textMuted
        lblStatus.Text = "Activating..."

        Try

            ' In a WinForms Async Sub, execution after Await resumes on the UI thread, so the
            ' label updates below can touch controls directly.
            Dim activationResult = Await LicenseManager.ActivateLicenseAsync(key)

            ' Any status other than "valid" or "machine_limit", including an unexpected value,
            ' falls through to the "not recognised" message. On failure the form stays open so the
            ' user can correct the key.
            If activationResult.status = "valid" Then
                LicenseManager.SaveLicenseSuccess(key, "")
                lblStatus.ForeColor = okGreen
                lblStatus.Text = "Activation successful."
                If Not String.IsNullOrWhiteSpace(txtEmail.Text) Then
                    LicenseManager.SaveSettingValue("LicenseEmail", txtEmail.Text.Trim())
                End If
                ' Close runs inside Try, so Finally still re-enables the controls on the form as
                ' it closes.
                Me.DialogResult = DialogResult.OK
                Me.Close()
            ElseIf activationResult.status = "machine_limit" Then
                lblStatus.ForeColor = errRed
                lblStatus.Text = "This licence has already been used on the maximum number of machines."
            Else
                lblStatus.ForeColor = errRed
                lblStatus.Text = "That licence key was not recognised."
            End If

        Catch
            ' Any exception from the activation call or from saving gets this same message, and
            ' nothing is saved.
            lblStatus.ForeColor = errRed
            lblStatus.Text = "Could not contact the licensing server. Please try again."
        Finally
            btnActivate.Enabled = True
            btnCancel.Enabled = True
            txtLicenseKey.Enabled = True
        End Try
    End Sub

    Private Async Sub btnResend_Click(sender As Object, e As EventArgs) Handles btnResend.Click
        Dim email = txtEmail.Text.Trim()

        ' Only an empty value is rejected here; the email format is not checked.
        If email = "" Then
            lblStatus.ForeColor = errRed
            lblStatus.Text = "Please enter your purchase email first."
            txtEmail.Focus()
            Exit Sub
        End If

        ' Resend locks all five inputs, including the email box and the resend button itself.
        btnActivate.Enabled = False
        btnCancel.Enabled = False
        btnResend.Enabled = False
        txtLicenseKey.Enabled = False
        txtEmail.Enabled = False
        lblStatus.ForeColor = textMuted
        lblStatus.Text = "Requesting licence email..."

        Try
            Dim result = Await LicenseManager.ResendLicenseEmailAsync(email)
            ' A Nothing result and a result with ok False both show the same wording as success.
            ' Only a successful result turns the text green and saves the email.
            If result IsNot Nothing AndAlso result.ok Then
                LicenseManager.SaveSettingValue("LicenseEmail", email)
                lblStatus.ForeColor = okGreen
                lblStatus.Text = "If an active licence exists for that email, it has been sent."
            Else
                lblStatus.ForeColor = textMuted
                lblStatus.Text = "If an active licence exists for that email, it has been sent."
            End If
        Catch
            ' Exceptions from the resend call or from saving the setting show the server-contact
            ' message instead.
            lblStatus.ForeColor = errRed
            lblStatus.Text = "Could not contact the licensing server. Please try again."
        Finally
            ' Finally re-enables the same five controls whether the request succeeded, returned a
            ' failure or threw an exception.
            btnActivate.Enabled = True
            btnCancel.Enabled = True
            btnResend.Enabled = True
            txtLicenseKey.Enabled = True
            txtEmail.Enabled = True
        End Try
    End Sub

End Class
