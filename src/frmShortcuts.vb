' Builds a dark, fixed-size dialog that lists keyboard shortcuts as titled cards inside a
' scrolling area. On load the form matches its owner's TopMost setting, creates every control in
' code, tries to load a logo from disk, and then fills the scroll panel with one card per group.
' PopulateGroups passes a running y coordinate through AddGroup, which places each card at that y
' and returns where the next card starts. BuildUi must run first, because the other two steps use
' the picture box and content panel it creates.
Imports System.Drawing
Imports System.Windows.Forms

Public Class frmShortcuts
    Private pnlMain As Panel
    Private pnlContent As Panel

    ' Header
    Private picLogo As PictureBox
    Private lblTitle As Label
    Private lblTagline As Label

    ' Footer
    Private btnClose As Button

    Private Sub frmShortcuts_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' If the owner stays on top, this dialog copies that setting, because an owner that stays
        ' on top would otherwise cover the dialog.
        If Me.Owner IsNot Nothing Then
            Me.TopMost = Me.Owner.TopMost
        End If
        ' The order matters: LoadLogoSafe uses picLogo and AddGroup adds to pnlContent, and both
        ' stay Nothing until BuildUi has run.
        BuildUi()
        LoadLogoSafe()
        PopulateGroups()
    End Sub

    Private Sub BuildUi()
        ' Once pnlMain exists, every control has already been built, so a repeat call returns and
        ' adds no duplicate controls.
        If pnlMain IsNot Nothing Then Return

        Me.Text = "Keyboard Shortcuts"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.BackColor = Color.FromArgb(11, 21, 32)
        Me.ForeColor = Color.White
        ' All children use absolute positions within this 620x700 client area: the scroll area
        ' covers y 120 to 620 and the Close button covers y 640 to 676.
        Me.ClientSize = New Size(620, 700)

        ' Padding on a docked panel moves only docked or anchored children, so it does not shift
        ' the absolutely positioned controls added below.
        pnlMain = New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20),
            .BackColor = Color.Transparent
        }
        Me.Controls.Add(pnlMain)

        picLogo = New PictureBox() With {
            .Location = New Point(20, 20),
            .Size = New Size(80, 80),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.Transparent
        }
        lblTitle = New Label() With {
            .AutoSize = False,
            .Location = New Point(115, 22),
            .Size = New Size(430, 36),
            .Text = "Keyboard Shortcuts",
            .Font = New Font("Segoe UI", 18, FontStyle.Bold),
            .ForeColor = Color.White
        }
        lblTagline = New Label() With {
            .AutoSize = False,
            .Location = New Point(118, 60),
            .Size = New Size(430, 22),
            .Text = "Playback, sync and control shortcuts",
            .Font = New Font("Segoe UI", 10),
            .ForeColor = Color.FromArgb(167, 183, 198)
        }

        ' Scroll area
        Dim pnlScroll As New Panel() With {
            .Location = New Point(20, 120),
            .Size = New Size(580, 500)
        }
        pnlScroll.AutoScroll = True
        pnlScroll.BackColor = Color.Transparent
        ' AddGroup adds its cards to this panel, and AutoScroll shows a scrollbar once the cards
        ' run past its 500-pixel height.
        pnlContent = pnlScroll

        ' Footer
        btnClose = CreateButton("Close", New Point(480, 640), primary:=False)
        ' Setting CancelButton below makes Escape click this button, so Escape also closes the
        ' dialog.
        AddHandler btnClose.Click, Sub() Me.Close()

        pnlMain.Controls.Add(picLogo)
        pnlMain.Controls.Add(lblTitle)
        pnlMain.Controls.Add(lblTagline)
        pnlMain.Controls.Add(pnlContent)
        pnlMain.Controls.Add(btnClose)

        Me.CancelButton = btnClose
    End Sub

    ''' <summary>
    ''' Makes a flat 120x36 button. UseVisualStyleBackColor is False so the chosen BackColor is
    ''' drawn, with amber colours when primary is set and dark slate colours otherwise.
    ''' </summary>
    Private Function CreateButton(text As String, location As Point, primary As Boolean) As Button
        Dim b As New Button()
        b.Text = text
        b.Location = location
        b.Size = New Size(120, 36)
        b.FlatStyle = FlatStyle.Flat
        b.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        b.UseVisualStyleBackColor = False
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

    Private Sub PopulateGroups()
        ' The cards stack down the panel: the rows 5, 5, 3 and 3 give heights 204, 204, 144 and
        ' 144, so the cards start at y 0, 216, 432 and 588. The last card ends at 732, which is
        ' past the 500-pixel view, so the list scrolls.
        Dim y As Integer = 0
        y = AddGroup("Playback", y,
                     Tuple.Create("Space", "Play / Pause"),
                     Tuple.Create("Left / Right", "Step back / forward 1 frame"),
                     Tuple.Create("Up / Down", "Jump forward / back 1 second"),
                     Tuple.Create("PageUp / PageDown", "Jump forward / back 10 seconds"),
                     Tuple.Create("O", "Open video"))
        y = AddGroup("Sync & Window", y,
                     Tuple.Create("S", "Toggle sync"),
                     Tuple.Create("T", "Toggle always on top"),
                     Tuple.Create("H", "Hide / Show controls"),
                     Tuple.Create("M", "Maximise / Minimise Window"),
                     Tuple.Create("F1", "Open help"))
        y = AddGroup("Playback Speed", y,
                     Tuple.Create(",  or  <", "Reduce playback speed"),
                     Tuple.Create(".  or  >", "Increase playback speed"),
                     Tuple.Create("/", "Reset playback speed to 1.00x"))
        y = AddGroup("Volume", y,
                     Tuple.Create("-", "Reduce volume"),
                     Tuple.Create("+  or  =", "Increase volume"),
                     Tuple.Create("0", "Mute / Unmute"))
    End Sub

    ''' <summary>
    ''' Card height is 40 for the heading plus 30 per row plus 14. With 5 rows and topY 0 that gives
    ''' 204, and the function returns 216, which adds a 12-pixel gap before the next card.
    ''' </summary>
    Private Function AddGroup(title As String, topY As Integer, ParamArray rows() As Tuple(Of String, String)) As Integer
        Dim panel As New Panel() With {
            .Location = New Point(0, topY),
            .Size = New Size(540, 40 + rows.Length * 30 + 14),
            .BackColor = Color.FromArgb(18, 30, 44)
        }
        Dim h As New Label() With {
            .Text = title,
            .Location = New Point(14, 10),
            .Size = New Size(500, 22),
            .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(245, 158, 11)
        }
        panel.Controls.Add(h)
        Dim rowY As Integer = 40
        ' Each row puts the key text at x 18 and its description at x 190. Rows advance 28 pixels,
        ' so five rows start at 40, 68, 96, 124 and 152.
        For Each r In rows
            Dim key As New Label() With {
                .Text = r.Item1,
                .Location = New Point(18, rowY),
                .Size = New Size(170, 22),
                .Font = New Font("Segoe UI Semibold", 9.5F),
                .ForeColor = Color.White,
                .TextAlign = ContentAlignment.MiddleLeft
            }
            Dim desc As New Label() With {
                .Text = r.Item2,
                .Location = New Point(190, rowY),
                .Size = New Size(330, 22),
                .Font = New Font("Segoe UI", 9.5F),
                .ForeColor = Color.FromArgb(200, 210, 220),
                .TextAlign = ContentAlignment.MiddleLeft
            }
            panel.Controls.Add(key)
            panel.Controls.Add(desc)
            rowY += 28
        Next
        pnlContent.Controls.Add(panel)
        Return topY + panel.Height + 12
    End Function

    ''' <summary>
    ''' Any old image is disposed before the search so a second call does not hold two bitmaps. The
    ''' paths are tried in order, with the Images subfolder before the startup folder and the main
    ''' logo before the tagline logo. Any exception is swallowed, so an unreadable file leaves the
    ''' logo blank and the dialog still opens.
    ''' </summary>
    Private Sub LoadLogoSafe()
        Try
            If picLogo.Image IsNot Nothing Then
                picLogo.Image.Dispose()
                picLogo.Image = Nothing
            End If
            Dim candidates = New String() {
                IO.Path.Combine(Application.StartupPath, "Images", "rs3videosync-logo-main.png"),
                IO.Path.Combine(Application.StartupPath, "rs3videosync-logo-main.png"),
                IO.Path.Combine(Application.StartupPath, "Images", "rs3videosync-logo-tagline.png"),
                IO.Path.Combine(Application.StartupPath, "rs3videosync-logo-tagline.png")
            }
            For Each p In candidates
                If IO.File.Exists(p) Then
                    Using fs As New IO.FileStream(p, IO.FileMode.Open, IO.FileAccess.Read)
                        ' Image.FromStream needs its stream open for the image's whole lifetime,
                        ' and a clone may still read from it, so the pixels are copied into a new
                        ' bitmap and the original disposed; the copy outlives the Using blocks and
                        ' the file is released.
                        Using img As Image = Image.FromStream(fs)
                            picLogo.Image = New Bitmap(img)
                        End Using
                        ' The first file that loads wins, so later candidates are never opened.
                        Exit For
                    End Using
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
End Class
