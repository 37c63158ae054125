''' <summary>A dialog over a picture of Race Studio's window where the user drags the capture region.</summary>
Public Class RegionSelector
    Inherits Form

    ''' <summary>The dragged rectangle, relative to the window's top-left.</summary>
    Public Property SelectedRegion As Rectangle

    Private dragStart As Point?
    Private ReadOnly btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Enabled = False}
    Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New(windowBounds As Rectangle)
        ' The dialog lies exactly over the window without a border, so its client coordinates are
        ' the window's own.
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Bounds = windowBounds
        ShowInTaskbar = False
        TopMost = True
        DoubleBuffered = True
        Cursor = Cursors.Cross
        BackgroundImageLayout = ImageLayout.None
        BackgroundImage = ScreenCapture.CaptureRegion(windowBounds)
        btnCancel.SetBounds(ClientSize.Width - 90, ClientSize.Height - 36, 80, 26)
        btnOk.SetBounds(ClientSize.Width - 176, ClientSize.Height - 36, 80, 26)
        Controls.AddRange({btnOk, btnCancel})
        AcceptButton = btnOk
        CancelButton = btnCancel
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        dragStart = e.Location
        SelectedRegion = Rectangle.Empty
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not dragStart.HasValue Then Return
        ' Dragged either way from the start point, kept inside the window.
        Dim r = Rectangle.FromLTRB(Math.Min(dragStart.Value.X, e.X), Math.Min(dragStart.Value.Y, e.Y),
                                   Math.Max(dragStart.Value.X, e.X), Math.Max(dragStart.Value.Y, e.Y))
        r.Intersect(ClientRectangle)
        SelectedRegion = r
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        dragStart = Nothing
        btnOk.Enabled = SelectedRegion.Width > 0 AndAlso SelectedRegion.Height > 0
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The hint sits by the buttons at the bottom, away from the channel list at the top left.
        Dim hint = "Drag a rectangle round Race Studio's Sess T row, then OK (Esc cancels)"
        Dim size = TextRenderer.MeasureText(hint, Font)
        e.Graphics.FillRectangle(Brushes.SteelBlue, 10, ClientSize.Height - 36, size.Width + 12, 26)
        TextRenderer.DrawText(e.Graphics, hint, Font, New Point(16, ClientSize.Height - 23 - size.Height \ 2), Color.White)
        If SelectedRegion.Width > 0 AndAlso SelectedRegion.Height > 0 Then
            Using pen As New Pen(Color.Red, 2)
                e.Graphics.DrawRectangle(pen, SelectedRegion)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        BackgroundImage?.Dispose()
        MyBase.OnFormClosed(e)
    End Sub
End Class
