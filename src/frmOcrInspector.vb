''' <summary>
''' Shows a single OCR read for inspection: the captured image, the raw OCR text, the matched line,
''' the parsed session time and related timing values. The constructor runs InitializeComponent and
''' then BuildUi. BuildUi styles the designer-created controls, creates two extra timing boxes,
''' clears the form and re-parents everything into a main panel holding an image card and a details
''' card. UpdateData is the single entry point for filling the form. It moves the call onto the UI
''' thread, replaces the shown image with its own clone, and leaves a field blank when its value is
''' missing. The form disposes the bitmap it holds whenever the bitmap is replaced and when the form
''' closes.
''' </summary>
Public Class frmOcrInspector
    Inherits Form

    ' Dark theme form styles
    Private pnlMain As Panel
    Private lblTitle As Label
    Private lblSubtitle As Label
    Private lblCaptureCaption As Label
    Private lblRawCaption As Label
    Private lblMatchedCaption As Label
    Private lblStatsCaption As Label

    ' Extra controls for timing fields
    Private txtVideoPos As TextBox
    ''' <summary>
    ''' Both timing boxes are created in BuildUi rather than by InitializeComponent, so they stay
    ''' Nothing until the constructor has run BuildUi, and UpdateData depends on that order.
    ''' </summary>
    Private txtLoadedOffset As TextBox


    ''' <summary>
    ''' InitializeComponent must run before BuildUi, because BuildUi styles, moves and re-parents
    ''' the controls it creates; BuildUi then overwrites the caption set here.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.Text = "OCR Inspector"
        Me.StartPosition = FormStartPosition.CenterParent

        BuildUi()
    End Sub

    Private Sub BuildUi()
        ' Window chrome
        Me.Text = "TalvaLin OCR Inspector"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.BackColor = Color.FromArgb(11, 21, 32)
        Me.ForeColor = Color.White
        Me.ClientSize = New Size(980, 660)

        Try
            ' If the icon file is absent or unreadable, the exception is swallowed and the form
            ' keeps its default icon.
            Me.Icon = New Icon(IO.Path.Combine(Application.StartupPath, "Images\talvalin-icon.ico"))
        Catch
        End Try

        ' Style key controls first (designer defaults are whatever Visual Studio set)
        picCapture.SizeMode = PictureBoxSizeMode.Zoom
        picCapture.BorderStyle = BorderStyle.FixedSingle
        picCapture.BackColor = Color.FromArgb(22, 35, 50)

        ' Only the raw OCR box is multiline; every other value fits on one row.
        StyleTextBox(txtRawOcr, True)
        StyleTextBox(txtMatchedLine, False)
        StyleTextBox(txtParsedMs, False)
        StyleTextBox(txtReadAt, False)
        StyleTextBox(txtOcrMs, False)

        ' Add Timing Details controls that may not exist in designer
        txtVideoPos = New TextBox()
        txtLoadedOffset = New TextBox()

        StyleTextBox(txtVideoPos, False)
        StyleTextBox(txtLoadedOffset, False)

        ' Button style
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        btnClose.BackColor = Color.FromArgb(33, 48, 64)
        btnClose.ForeColor = Color.White
        btnClose.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)
        btnClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(45, 60, 78)
        btnClose.FlatAppearance.MouseDownBackColor = Color.FromArgb(38, 52, 68)
        btnClose.Text = "Close"

        ' Label captions
        Label1.Text = "OCR time taken (ms)"
        Label2.Text = "Processed at"
        Label3.Text = "Captured image"
        Label4.Text = "Raw OCR text"
        Label5.Text = "Matched SessT line"
        Label6.Text = "Session time (s)"

        ' The six designer labels get the same muted caption style as the two labels built below,
        ' so all captions look alike.
        For Each lbl In {Label1, Label2, Label3, Label4, Label5, Label6}
            lbl.ForeColor = Color.FromArgb(167, 183, 198)
            lbl.Font = New Font("Segoe UI", 9, FontStyle.Bold)
            lbl.AutoSize = True
            lbl.BackColor = Color.Transparent
        Next

        Dim lblVideoPosCaption As New Label() With {
            .Text = "Video position (s)",
            .ForeColor = Color.FromArgb(167, 183, 198),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        Dim lblLoadedOffsetCaption As New Label() With {
            .Text = "Loaded offset (s)",
            .ForeColor = Color.FromArgb(167, 183, 198),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }

        ' --- Rebuild window layout ---
        Me.Controls.Clear()

        ' Wrapping panel
        pnlMain = New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20),
            .BackColor = Color.Transparent
        }
        ' Clearing the form's controls just above detaches the designer-placed controls without
        ' disposing them, so they keep their styling and can be re-added to the card panels here.
        Me.Controls.Add(pnlMain)

        ' Title and subtitle
        lblTitle = New Label() With {
            .Text = "OCR Inspector",
            .Location = New Point(20, 18),
            .Size = New Size(300, 36),
            .Font = New Font("Segoe UI", 20, FontStyle.Bold),
            .ForeColor = Color.White
        }
        lblSubtitle = New Label() With {
            .Text = "Inspect the captured image, OCR output and current sync values.",
            .Location = New Point(22, 56),
            .Size = New Size(560, 22),
            .Font = New Font("Segoe UI", 10, FontStyle.Regular),
            .ForeColor = Color.FromArgb(167, 183, 198)
        }

        ' Left card (image)
        Dim pnlImage As New Panel() With {
            .Location = New Point(20, 100),
            .Size = New Size(330, 490),
            .BackColor = Color.FromArgb(17, 27, 38),
            .BorderStyle = BorderStyle.FixedSingle
        }
        ' These coordinates are relative to pnlImage, the panel Label3 and picCapture are added to
        ' below.
        Label3.Location = New Point(14, 14)
        picCapture.Location = New Point(14, 40)
        picCapture.Size = New Size(300, 430)
        pnlImage.Controls.Add(Label3)
        pnlImage.Controls.Add(picCapture)

        ' Right card (OCR + parse + timing)
        Dim pnlRight As New Panel() With {
            .Location = New Point(370, 100),
            .Size = New Size(585, 490),
            .BackColor = Color.FromArgb(17, 27, 38),
            .BorderStyle = BorderStyle.FixedSingle
        }

        ' Raw OCR
        Label4.Location = New Point(16, 14)
        ' Right-card coordinates are relative to pnlRight: the full-width boxes start at x 16, and
        ' the three timing boxes sit in columns at x 16, 155 and 295.
        txtRawOcr.Location = New Point(16, 40)
        txtRawOcr.Size = New Size(550, 180)

        ' Matched SessT line
        Label5.Location = New Point(16, 235)
        txtMatchedLine.Location = New Point(16, 260)
        txtMatchedLine.Size = New Size(550, 28)

        ' Parsed ms
        Label6.Location = New Point(16, 305)
        txtParsedMs.Location = New Point(16, 330)
        txtParsedMs.Size = New Size(120, 28)

        ' Loaded offset
        lblLoadedOffsetCaption.Location = New Point(155, 305)
        txtLoadedOffset.Location = New Point(155, 330)
        txtLoadedOffset.Size = New Size(120, 28)

        ' Video position
        lblVideoPosCaption.Location = New Point(295, 305)
        txtVideoPos.Location = New Point(295, 330)
        txtVideoPos.Size = New Size(120, 28)

        ' OCR time + timestamp
        Label1.Location = New Point(16, 375)
        txtOcrMs.Location = New Point(16, 400)
        txtOcrMs.Size = New Size(60, 28)

        Label2.Location = New Point(295, 375)
        txtReadAt.Location = New Point(295, 400)
        txtReadAt.Size = New Size(140, 28)

        ' Close button
        btnClose.Location = New Point(455, 430)
        btnClose.Size = New Size(111, 38)

        ' Add controls to right panel
        pnlRight.Controls.Add(Label4)
        pnlRight.Controls.Add(txtRawOcr)
        pnlRight.Controls.Add(Label5)
        pnlRight.Controls.Add(txtMatchedLine)
        pnlRight.Controls.Add(Label6)
        pnlRight.Controls.Add(txtParsedMs)
        pnlRight.Controls.Add(lblVideoPosCaption)
        pnlRight.Controls.Add(txtVideoPos)
        pnlRight.Controls.Add(lblLoadedOffsetCaption)
        pnlRight.Controls.Add(txtLoadedOffset)
        pnlRight.Controls.Add(Label1)
        pnlRight.Controls.Add(txtOcrMs)
        pnlRight.Controls.Add(Label2)
        pnlRight.Controls.Add(txtReadAt)
        pnlRight.Controls.Add(btnClose)

        ' Add everything to main panel
        pnlMain.Controls.Add(lblTitle)
        pnlMain.Controls.Add(lblSubtitle)
        pnlMain.Controls.Add(pnlImage)
        pnlMain.Controls.Add(pnlRight)

        ' Cancel button = Close
        Me.CancelButton = btnClose

    End Sub

    ''' <summary>
    ''' Every box styled here is a read-only display with TabStop off, so keyboard focus skips over
    ''' it.
    ''' </summary>
    Private Sub StyleTextBox(tb As TextBox, multiline As Boolean)
        tb.ReadOnly = True
        tb.BorderStyle = BorderStyle.FixedSingle
        tb.BackColor = Color.FromArgb(22, 35, 50)
        tb.ForeColor = Color.White
        tb.Font = New Font("Consolas", 10, FontStyle.Regular)
        tb.Multiline = multiline
        tb.TabStop = False

        ' Wrapping is off so each OCR line keeps its own row, and the horizontal scrollbar exposes
        ' long lines.
        If multiline Then
            tb.ScrollBars = ScrollBars.Both
            tb.WordWrap = False
        End If
    End Sub

    ''' <summary>
    ''' Each nullable argument, and each string that is Nothing, produces an empty field rather than
    ''' an error, so a caller can pass only what a given read produced.
    ''' </summary>
    Public Sub UpdateData(bmp As Bitmap,
                      rawText As String,
                      ocrMs As Long?,
                      matchedLine As String,
                      parsedMs As Long?,
                      readAt As Date?,
                      loadedOffsetSeconds As Double?,
                      videoPositionSeconds As Double?)
        ' Invoke is synchronous: a worker thread waits here until the UI thread has rerun this
        ' method with the same arguments, and only then returns.
        If InvokeRequired Then
            Invoke(New Action(Sub() UpdateData(bmp, rawText, ocrMs, matchedLine,
                                parsedMs, readAt, loadedOffsetSeconds, videoPositionSeconds)))
            Return
        End If

        ' Image
        If picCapture.Image IsNot Nothing Then
            ' The old image is detached before it is disposed, so the PictureBox never paints a
            ' disposed bitmap.
            Dim old = picCapture.Image
            picCapture.Image = Nothing
            old.Dispose()
        End If

        If bmp IsNot Nothing Then
            ' The form keeps a clone, so the caller still owns bmp and may dispose or reuse it
            ' afterwards; passing Nothing leaves the picture empty.
            picCapture.Image = CType(bmp.Clone(), Bitmap)
        End If

        ' CORE fields
        txtOcrMs.Text = If(ocrMs.HasValue, ocrMs.Value.ToString(), "")
        ' TextBox breaks lines only on CRLF, so bare LF characters from the OCR output are
        ' converted here.
        txtRawOcr.Text = If(rawText, "").Replace(vbLf, vbCrLf)
        txtMatchedLine.Text = If(matchedLine, "")

        ' The value is shown in seconds even though it arrives as milliseconds: 83450 becomes
        ' 83.45 and is shown as "83.45". A missing, zero or negative value leaves the field blank.
        Dim parsedSeconds As Double = If(parsedMs.HasValue, (parsedMs / 1000.0).Value, 0.0)
        txtParsedMs.Text = If(parsedSeconds > 0.0, parsedSeconds.ToString("F2"), "")

        ' Uses a 24-hour clock with milliseconds, for example 14:05:09.123.
        txtReadAt.Text = If(readAt.HasValue, readAt.Value.ToString("HH:mm:ss.fff"), "")

        ' TIMING / EXTRA INFO
        txtLoadedOffset.Text = If(loadedOffsetSeconds.HasValue,
                              loadedOffsetSeconds.Value.ToString("F2"), "")

        ' F2 always gives two decimals (1.5 shows as "1.50") and uses the current culture's
        ' decimal separator.
        txtVideoPos.Text = If(videoPositionSeconds.HasValue, videoPositionSeconds.Value.ToString("F2"), "")
    End Sub

    ''' <summary>
    ''' The bitmap shown here is the form's own clone from UpdateData, so the form releases it when
    ''' closing.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Dispose image when the form is closed
        If picCapture.Image IsNot Nothing Then
            picCapture.Image.Dispose()
            picCapture.Image = Nothing
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Also reached by pressing Escape, because btnClose is set as the form's CancelButton.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
