''' <summary>
''' Asks a final time before cutting part off the *start* or *end* of a video.
''' A cut has two roads -- replace the original in place, or save an extra
''' copy -- so the dialog offers both, plus Cancel.
''' </summary>
Public Class frmTrimConfirm
    Inherits Form

    ''' <summary>
    ''' Builds the trim confirmation as a dark, fixed-size dialog. cutStart picks which end is
    ''' removed; keepStart and keepEnd bound the kept span in seconds. here is the current playback
    ''' position. savedBytes and synced only change the wording.
    ''' </summary>
    Public Sub New(ByVal cutStart As Boolean, ByVal keepStart As Double, ByVal keepEnd As Double, ByVal length As Double, ByVal here As Double, ByVal savedBytes As Long, ByVal synced As Boolean)
        Text = "Trim video"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(540, 300)

        Dim muted = Color.FromArgb(167, 183, 198)

        Dim heading As New Label With {
            .Text = If(cutStart, "Cut off the start of the video?", "Cut off the end of the video?"),
            .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold),
            .AutoSize = True,
            .Location = New Point(24, 14)}

        Dim detail As String
        Dim points As New List(Of String)
        If cutStart Then
            ' For a start cut the removed length equals keepStart, so it is printed twice. For
            ' example, keepStart 12, keepEnd 90 and length 90 give "Removes the first 0:12.0 and
            ' keeps 0:12.0 to the end (1:18.0 of 1:30.0)."
            points.Add(String.Format("Removes the first {0} and keeps {1} to the end ({2} of {3}).", Clock(keepStart), Clock(keepStart), Clock(keepEnd - keepStart), Clock(length)))
            ' The 0.05 s slack hides this note when the kept start is within a twentieth of a
            ' second of the current position. A kept start 2.4 s before here reads "2.4 s".
            If here - keepStart > 0.05 Then points.Add(String.Format("A quick trim has to start on a keyframe, so it starts {0:0.0} s before where the video is now.", here - keepStart))
        Else
            ' For an end cut the kept span runs from zero, so keepEnd is both where it ends and
            ' how long it is.
            points.Add(String.Format("Removes the last {0} and keeps the start to {1} ({2} of {3}).", Clock(length - keepEnd), Clock(keepEnd), Clock(keepEnd), Clock(length)))
        End If
        points.Add(String.Format("Saves about {0}. Nothing is re-encoded, so the picture and sound are untouched.", FormatBytes(savedBytes)))
        If synced Then points.Add("The sync is adjusted to suit, so the overlay and lap marks still line up.")
        ' Blank lines between points keep each one as its own paragraph inside the wrapping label.
        detail = String.Join(vbCrLf & vbCrLf, points)

        Dim detailLabel As New Label With {
            .Text = detail,
            .Font = New Font("Segoe UI", 10.0F),
            .Location = New Point(24, 58),
            .MaximumSize = New Size(492, 0),
            .AutoSize = True}

        Dim note As New Label With {
            .Text = "Trimming the original sends it to the Recycle Bin. If it's too big for the Recycle Bin, Windows asks before deleting it for good.",
            .Font = New Font("Segoe UI", 9.0F),
            .ForeColor = muted,
            .MaximumSize = New Size(492, 0),
            .AutoSize = True}

        Dim redo = MakeButton("Trim the original", 150, primary:=True)
        Dim saveCopy = MakeButton("Save as a new file", 160, primary:=False)
        Dim cancel = MakeButton("Cancel", 90, primary:=False)
        ' The caller tells the three choices apart only by the returned DialogResult: Yes to trim
        ' in place, No to save a copy, Cancel to do nothing.
        redo.DialogResult = DialogResult.Yes
        saveCopy.DialogResult = DialogResult.No
        cancel.DialogResult = DialogResult.Cancel
        ' Enter picks the primary trim button, and Esc closes the dialog as Cancel.
        AcceptButton = redo
        CancelButton = cancel

        Controls.AddRange({heading, detailLabel, note, redo, saveCopy, cancel})

        ' Lay everything out once the dialog is on a screen, so the text's
        ' measured height and the margins reflect this monitor's DPI.
        AddHandler Load, Sub()
                             ' Margins scale from a 14-pixel base at 96 DPI, so at 144 DPI pad is
                             ' 21. Each label goes below the previous one's measured bottom, and
                             ' the client height is fitted to the button row last.
                             Dim pad As Integer = CInt(14 * DeviceDpiOf(Me) / 96)
                             detailLabel.Top = heading.Bottom + pad
                             note.Location = New Point(detailLabel.Left, detailLabel.Bottom + pad)
                             Dim buttonRow As Integer = note.Bottom + pad + pad \ 2
                             Dim x As Integer = detailLabel.Left
                             For Each b In {redo, saveCopy, cancel}
                                 b.Location = New Point(x, buttonRow)
                                 ' Buttons run left to right with half a pad between them,
                                 ' starting at the labels' left edge.
                                 x = b.Right + pad \ 2
                             Next
                             ClientSize = New Size(ClientSize.Width, redo.Bottom + pad + pad \ 2)
                         End Sub
    End Sub

    Private Shared Function Clock(ByVal seconds As Double) As String
        Dim ts = TimeSpan.FromSeconds(Math.Max(0, seconds))
        ' Under an hour, tenths are shown: 75.25 s gives 1:15.2. From an hour on they are dropped:
        ' 3725 s gives 1:02:05. Negative input counts as zero.
        Return If(ts.TotalHours >= 1, ts.ToString("h\:mm\:ss"), ts.ToString("m\:ss\.f"))
    End Function

    Public Shared Function FormatBytes(ByVal bytes As Long) As String
        ' From 1 GiB up, sizes show in GB with one decimal, so 1610612736 bytes gives 1.5 GB.
        ' Below that, whole MB are rounded down and never shown as less than 1 MB.
        If bytes >= 1073741824 Then Return String.Format("{0:0.0} GB", bytes / 1073741824.0)
        Return String.Format("{0} MB", Math.Max(1L, bytes \ 1048576))
    End Function

    Private Shared Function MakeButton(ByVal text As String, ByVal width As Integer, ByVal primary As Boolean) As Button
        Dim b As New Button
        b.Text = text
        b.Size = New Size(width, 36)
        b.FlatStyle = FlatStyle.Flat
        b.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        b.UseVisualStyleBackColor = False
        ' The primary button gets an amber fill with a matching border; the others get a dark fill
        ' with a lighter border.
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
