<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmOcrInspector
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
        picCapture = New PictureBox()
        txtRawOcr = New TextBox()
        txtMatchedLine = New TextBox()
        txtParsedMs = New TextBox()
        btnClose = New Button()
        txtReadAt = New TextBox()
        txtOcrMs = New TextBox()
        Label1 = New Label()
        Label2 = New Label()
        Label3 = New Label()
        Label4 = New Label()
        Label5 = New Label()
        Label6 = New Label()
        CType(picCapture, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' picCapture
        ' 
        picCapture.Location = New Point(12, 33)
        picCapture.Name = "picCapture"
        picCapture.Size = New Size(297, 337)
        picCapture.TabIndex = 0
        picCapture.TabStop = False
        ' 
        ' txtRawOcr
        ' 
        txtRawOcr.Location = New Point(357, 33)
        txtRawOcr.Multiline = True
        txtRawOcr.Name = "txtRawOcr"
        txtRawOcr.ScrollBars = ScrollBars.Both
        txtRawOcr.Size = New Size(369, 234)
        txtRawOcr.TabIndex = 1
        txtRawOcr.WordWrap = False
        ' 
        ' txtMatchedLine
        ' 
        txtMatchedLine.Location = New Point(357, 306)
        txtMatchedLine.Name = "txtMatchedLine"
        txtMatchedLine.Size = New Size(369, 27)
        txtMatchedLine.TabIndex = 2
        ' 
        ' txtParsedMs
        ' 
        txtParsedMs.Location = New Point(357, 376)
        txtParsedMs.Name = "txtParsedMs"
        txtParsedMs.Size = New Size(115, 27)
        txtParsedMs.TabIndex = 3
        ' 
        ' btnClose
        ' 
        btnClose.Location = New Point(357, 436)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(111, 53)
        btnClose.TabIndex = 4
        btnClose.Text = "Close"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' txtReadAt
        ' 
        txtReadAt.Location = New Point(539, 376)
        txtReadAt.Name = "txtReadAt"
        txtReadAt.Size = New Size(187, 27)
        txtReadAt.TabIndex = 5
        ' 
        ' txtOcrMs
        ' 
        txtOcrMs.Location = New Point(194, 376)
        txtOcrMs.Name = "txtOcrMs"
        txtOcrMs.Size = New Size(115, 27)
        txtOcrMs.TabIndex = 6
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(12, 379)
        Label1.Name = "Label1"
        Label1.Size = New Size(179, 20)
        Label1.TabIndex = 7
        Label1.Text = "OCR Processing time (Ms)"
        Label1.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(539, 353)
        Label2.Name = "Label2"
        Label2.Size = New Size(114, 20)
        Label2.TabIndex = 8
        Label2.Text = "Time of process"
        Label2.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(12, 10)
        Label3.Name = "Label3"
        Label3.Size = New Size(119, 20)
        Label3.TabIndex = 9
        Label3.Text = "Image Captured:"
        Label3.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(357, 10)
        Label4.Name = "Label4"
        Label4.Size = New Size(132, 20)
        Label4.TabIndex = 10
        Label4.Text = "Raw text extracted"
        Label4.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(357, 283)
        Label5.Name = "Label5"
        Label5.Size = New Size(189, 20)
        Label5.TabIndex = 11
        Label5.Text = "Session Time line extracted"
        Label5.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Point(357, 350)
        Label6.Name = "Label6"
        Label6.Size = New Size(95, 20)
        Label6.TabIndex = 12
        Label6.Text = "Session Time"
        Label6.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' frmOcrInspector
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(793, 495)
        Controls.Add(Label6)
        Controls.Add(Label5)
        Controls.Add(Label4)
        Controls.Add(Label3)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Controls.Add(txtOcrMs)
        Controls.Add(txtReadAt)
        Controls.Add(btnClose)
        Controls.Add(txtParsedMs)
        Controls.Add(txtMatchedLine)
        Controls.Add(txtRawOcr)
        Controls.Add(picCapture)
        Name = "frmOcrInspector"
        Text = "TalvaLin OCR Information"
        CType(picCapture, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents picCapture As PictureBox
    Friend WithEvents txtRawOcr As TextBox
    Friend WithEvents txtMatchedLine As TextBox
    Friend WithEvents txtParsedMs As TextBox
    Friend WithEvents btnClose As Button
    Friend WithEvents txtReadAt As TextBox
    Friend WithEvents txtOcrMs As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
End Class
