Option Strict On
''' <summary>
''' Centres a window over its owner by computing its location when it loads, clamped to the
''' owner's screen.
''' </summary>
Public Module WindowPlacement

    ''' <summary>Show <paramref name="f"/> centred over <paramref name="owner"/>.</summary>
    Public Sub ShowOver(f As System.Windows.Forms.Form, owner As System.Windows.Forms.Form)
        ' Any other start position would let Windows Forms place the form itself and override
        ' the Location set in Load.
        f.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        ' Centring at Load uses the form's final size just before it first appears.
        AddHandler f.Load, Sub() CentreOver(f, owner)
        f.Show(owner)
    End Sub

    ''' <summary>Centre <paramref name="f"/> on <paramref name="owner"/>, clamped to the screen.</summary>
    Public Sub CentreOver(f As System.Windows.Forms.Form, owner As System.Windows.Forms.Form)
        If owner Is Nothing OrElse owner.IsDisposed Then Return
        Dim r As System.Drawing.Rectangle =
            If(owner.WindowState = System.Windows.Forms.FormWindowState.Minimized, owner.RestoreBounds, owner.Bounds)
        Dim scr As System.Drawing.Rectangle = System.Windows.Forms.Screen.FromRectangle(r).WorkingArea
        Dim x As Integer = r.Left + (r.Width - f.Width) \ 2
        Dim y As Integer = r.Top + (r.Height - f.Height) \ 2
        ' Max is applied last, so a form wider or taller than the working area keeps its left
        ' or top edge on screen.
        x = Math.Max(scr.Left, Math.Min(x, scr.Right - f.Width))
        y = Math.Max(scr.Top, Math.Min(y, scr.Bottom - f.Height))
        f.Location = New System.Drawing.Point(x, y)
    End Sub

    ''' <summary>
    ''' <c>Control.DeviceDpi</c> where the framework has it; Mono's forms lack it, so there the
    ''' screen's DPI is used.
    ''' </summary>
    Public Function DeviceDpiOf(c As System.Windows.Forms.Control) As Integer
        Dim p = GetType(System.Windows.Forms.Control).GetProperty("DeviceDpi")
        If p IsNot Nothing Then Return CInt(p.GetValue(c))
        Using g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
            Return CInt(g.DpiX)
        End Using
    End Function

End Module
