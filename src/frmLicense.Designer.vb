<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmLicense
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblInstruction = New System.Windows.Forms.Label()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.txtLicenseKey = New System.Windows.Forms.TextBox()
        Me.lblStatusCaption = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnActivate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblEmailPrompt = New System.Windows.Forms.Label()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.btnResend = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = False
        Me.lblTitle.Location = New System.Drawing.Point(24, 18)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(260, 34)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Activate TalvaLin"
        '
        'lblInstruction
        '
        Me.lblInstruction.AutoSize = False
        Me.lblInstruction.Location = New System.Drawing.Point(24, 56)
        Me.lblInstruction.Name = "lblInstruction"
        Me.lblInstruction.Size = New System.Drawing.Size(500, 40)
        Me.lblInstruction.TabIndex = 1
        Me.lblInstruction.Text = "Enter your licence key to activate this copy."
        '
        'lblPrompt
        '
        Me.lblPrompt.AutoSize = True
        Me.lblPrompt.Location = New System.Drawing.Point(24, 168)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(79, 20)
        Me.lblPrompt.TabIndex = 5
        Me.lblPrompt.Text = "Licence key"
        '
        'txtLicenseKey
        '
        Me.txtLicenseKey.Location = New System.Drawing.Point(24, 192)
        Me.txtLicenseKey.Name = "txtLicenseKey"
        Me.txtLicenseKey.Size = New System.Drawing.Size(500, 27)
        Me.txtLicenseKey.TabIndex = 6
        '
        'lblStatusCaption
        '
        Me.lblStatusCaption.AutoSize = True
        Me.lblStatusCaption.Location = New System.Drawing.Point(24, 232)
        Me.lblStatusCaption.Name = "lblStatusCaption"
        Me.lblStatusCaption.Size = New System.Drawing.Size(46, 20)
        Me.lblStatusCaption.TabIndex = 7
        Me.lblStatusCaption.Text = "Status"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(24, 256)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(500, 42)
        Me.lblStatus.TabIndex = 8
        Me.lblStatus.Text = "-"
        '
        'btnActivate
        '
        Me.btnActivate.Location = New System.Drawing.Point(302, 18)
        Me.btnActivate.Name = "btnActivate"
        Me.btnActivate.Size = New System.Drawing.Size(106, 34)
        Me.btnActivate.TabIndex = 6
        Me.btnActivate.Text = "Activate"
        Me.btnActivate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(418, 18)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(106, 34)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Continue Trial"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblEmailPrompt
        '
        Me.lblEmailPrompt.AutoSize = True
        Me.lblEmailPrompt.Location = New System.Drawing.Point(24, 104)
        Me.lblEmailPrompt.Name = "lblEmailPrompt"
        Me.lblEmailPrompt.Size = New System.Drawing.Size(95, 20)
        Me.lblEmailPrompt.TabIndex = 2
        Me.lblEmailPrompt.Text = "Purchase email"
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(24, 128)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(384, 27)
        Me.txtEmail.TabIndex = 3
        '
        'btnResend
        '
        Me.btnResend.Location = New System.Drawing.Point(418, 126)
        Me.btnResend.Name = "btnResend"
        Me.btnResend.Size = New System.Drawing.Size(106, 31)
        Me.btnResend.TabIndex = 4
        Me.btnResend.Text = "Resend"
        Me.btnResend.UseVisualStyleBackColor = True
        '
        'frmLicense
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(21, Byte), Integer), CType(CType(32, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(550, 315)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblInstruction)
        Me.Controls.Add(Me.lblPrompt)
        Me.Controls.Add(Me.txtLicenseKey)
        Me.Controls.Add(Me.lblStatusCaption)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnActivate)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lblEmailPrompt)
        Me.Controls.Add(Me.txtEmail)
        Me.Controls.Add(Me.btnResend)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLicense"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Activate TalvaLin"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTitle As Label
    Friend WithEvents lblInstruction As Label
    Friend WithEvents lblPrompt As Label
    Friend WithEvents txtLicenseKey As TextBox
    Friend WithEvents lblStatusCaption As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnActivate As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblEmailPrompt As Label
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents btnResend As Button
End Class
