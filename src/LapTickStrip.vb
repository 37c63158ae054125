' Paints a tick for each lap start across a thin strip and lines the ticks up with the usable span
' of a TrackBar above it. SetMarks stores the lap-start fractions and lap numbers as two lists
' paired by position, so callers pass equal-length sequences. OnPaint draws the ticks, and MarkAt
' finds the tick under the mouse for OnMouseMove and OnMouseClick. Both re-read the slider
' geometry through GetTrackExtent on every call, so the ticks follow the slider as it resizes. The
' FastestLap tick is drawn in a second pass, and a hover within 6 px shows a tooltip while a click
' raises MarkClicked.
Imports System.Runtime.InteropServices

''' <summary>Thin strip sitting above a lap slider. Each tick marks where a lap
''' began; clicking a tick raises MarkClicked with its session fraction and lap
''' number. The x-alignment to the slider follows the slider's channel and thumb
''' geometry (TBM_GETCHANNELRECT / TBM_GETTHUMBRECT).</summary>
Public Class LapTickStrip

    ''' <summary>
    ''' Sequential layout gives this the shape of a Win32 RECT, so SendMessage can fill it by
    ''' reference.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeRect
        Dim Left, Top, Right, Bottom As Integer
    End Structure
    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, ByRef rect As NativeRect) As IntPtr
    End Function
    Const TBM_GETCHANNELRECT As Integer = &H41A
    Const TBM_GETTHUMBRECT As Integer = &H419

    ''' <summary>
    ''' Each value is a fraction from 0 to 1 of the session and shares its index with lapNumbers.
    ''' </summary>
    Private ReadOnly marks As New List(Of Double) ' session fraction of each lap's start
    Private ReadOnly lapNumbers As New List(Of Integer)
    Private ReadOnly tip As New ToolTip With {.ShowAlways = True}
    ''' <summary>
    ''' Caches the current tooltip text, so SetToolTip is called only when the text changes rather
    ''' than on every mouse move.
    ''' </summary>
    Private lastTip As String = ""
    ''' <summary>The lap whose tick is painted as a taller standout.</summary>
    Public Property FastestLap As Integer
    Public Property Track As TrackBar

    Public Event MarkClicked(fraction As Double, lapNumber As Integer)

    Public Sub New()
        DoubleBuffered = True
        ' Tick positions scale with width, so ResizeRedraw repaints the strip whenever it is
        ' resized.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Height = 10
        Cursor = Cursors.Default
    End Sub

    Public Sub SetMarks(fractions As IEnumerable(Of Double), laps As IEnumerable(Of Integer))
        marks.Clear()
        lapNumbers.Clear()
        marks.AddRange(fractions)
        lapNumbers.AddRange(laps)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Falls back to a 13 px inset from each edge. Otherwise it takes the slider's channel, inset
    ''' by half the thumb width, so that fractions 0 and 1 land under the thumb centre. For example,
    ''' channel 8..392, thumb width 11, Track.Left 20 and strip Left 12 give 8+5+8=21 and
    ''' 392-5+8=395.
    ''' </summary>
    Private Sub GetTrackExtent(ByRef leftX As Single, ByRef rightX As Single)
        leftX = 13
        rightX = Width - 13
        If Track Is Nothing OrElse Not Track.IsHandleCreated Then Return
        Dim channel As New NativeRect, thumb As New NativeRect
        Try
            SendMessage(Track.Handle, TBM_GETCHANNELRECT, IntPtr.Zero, channel)
            SendMessage(Track.Handle, TBM_GETTHUMBRECT, IntPtr.Zero, thumb)
            ' A channel 10 px wide or less keeps the defaults.
            If channel.Right > channel.Left + 10 Then
                Dim half As Integer = Math.Max(0, (thumb.Right - thumb.Left) \ 2)
                leftX = channel.Left + half + (Track.Left - Left)
                rightX = channel.Right - half + (Track.Left - Left)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' This is a linear interpolation: fraction 0.5 over 21..395 gives 208.
    ''' </summary>
    Private Function MarkX(fraction As Double, leftX As Single, rightX As Single) As Single
        Return CSng(leftX + fraction * (rightX - leftX))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        If marks.Count = 0 Then Return
        Dim leftX As Single, rightX As Single
        GetTrackExtent(leftX, rightX)
        ' the fastest lap paints last (on top) as a taller standout
        Using brush As New SolidBrush(Color.FromArgb(245, 158, 11))
            For i As Integer = 0 To marks.Count - 1
                If lapNumbers(i) = FastestLap Then Continue For
                Dim x As Single = MarkX(marks(i), leftX, rightX)
                ' Ordinary ticks are 2 px wide and inset 1 px at the top and bottom, so the
                ' full-height fastest tick stands out.
                e.Graphics.FillRectangle(brush, x - 1, 1, 2, Height - 2)
            Next
        End Using
        Using fastBrush As New SolidBrush(Color.FromArgb(190, 140, 240))
            For i As Integer = 0 To marks.Count - 1
                If lapNumbers(i) <> FastestLap Then Continue For
                Dim x As Single = MarkX(marks(i), leftX, rightX)
                e.Graphics.FillRectangle(fastBrush, x - 1.5F, 0, 3, Height)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns the index of the nearest tick strictly closer than 6 px, or -1 if there is none. On
    ''' equal distance, the earlier index wins.
    ''' </summary>
    Private Function MarkAt(x As Integer) As Integer
        Dim leftX As Single, rightX As Single
        GetTrackExtent(leftX, rightX)
        Dim best As Integer = -1, bestDist As Single = 6
        For i As Integer = 0 To marks.Count - 1
            Dim d As Single = Math.Abs(MarkX(marks(i), leftX, rightX) - x)
            If d < bestDist Then bestDist = d : best = i
        Next
        Return best
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim hit As Integer = MarkAt(e.X)
        Cursor = If(hit >= 0, Cursors.Hand, Cursors.Default)
        ' No hit gives an empty string, which clears the tooltip.
        Dim tipText As String = If(hit >= 0, $"Lap {lapNumbers(hit)} starts here" & If(lapNumbers(hit) = FastestLap, " - the fastest lap", "") & " (click to jump)", "")
        If tipText <> lastTip Then
            lastTip = tipText
            tip.SetToolTip(Me, tipText)
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Dim hit As Integer = MarkAt(e.X)
        If hit >= 0 Then RaiseEvent MarkClicked(marks(hit), lapNumbers(hit))
    End Sub
End Class
