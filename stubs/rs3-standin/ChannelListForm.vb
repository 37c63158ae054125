' Stand-in for AiM Race Studio 3's channel list, which can't run here: rows of "<channel> [unit]"
' and the value at the cursor, as TalvaLin's live sync reads them from the screen. Left/Right move
' the cursor by 0.1 s, Space plays and pauses it in real time. Arguments: [x y [start seconds]].
Imports System.Globalization

Public Class ChannelListForm
    Inherits Form

    Private Const SessionSeconds As Double = 900, LapSeconds As Double = 92.5
    Private Const ListTop As Integer = 34, RowHeight As Integer = 22, ListWidth As Integer = 280

    ' The cursor is startSeconds plus the time the clock has run since it was last started.
    Private startSeconds As Double = 83.45
    Private ReadOnly clock As New Diagnostics.Stopwatch()
    Private ReadOnly ticker As New Timer With {.Interval = 40}

    Public Shared Sub Main(args As String())
        Dim form As New ChannelListForm()
        If args.Length >= 2 Then form.Location = New Point(CInt(args(0)), CInt(args(1)))
        If args.Length >= 3 Then form.startSeconds = Double.Parse(args(2), CultureInfo.InvariantCulture)
        Application.Run(form)
    End Sub

    Public Sub New()
        Text = "Race Studio 3 (stand-in)"
        StartPosition = FormStartPosition.Manual
        Location = New Point(40, 40)
        ClientSize = New Size(720, ListTop + 8 * RowHeight + 16)
        Font = New Font("Segoe UI", 9)
        DoubleBuffered = True
        AddHandler ticker.Tick, Sub() Invalidate()
    End Sub

    Private ReadOnly Property CursorSeconds As Double
        Get
            Return Math.Max(0, Math.Min(SessionSeconds, startSeconds + clock.Elapsed.TotalSeconds))
        End Get
    End Property

    ' The channels at time t, worked out from one made-up lap repeated through the session.
    Private Shared Function Rows(t As Double) As String(,)
        Dim inv = CultureInfo.InvariantCulture
        Dim lapT = t Mod LapSeconds
        Dim speed = 120 + 55 * Math.Sin(2 * Math.PI * lapT / LapSeconds)
        Return {{"Sess T [s]", t.ToString("F3", inv)},
                {"Lap T [s]", lapT.ToString("F3", inv)},
                {"Lap [#]", CStr(Math.Floor(t / LapSeconds) + 1)},
                {"GPS Speed [km/h]", speed.ToString("F1", inv)},
                {"RPM [rpm]", CStr(CInt(3000 + speed * 50))},
                {"Gear [#]", CStr(Math.Min(6, 1 + CInt(speed) \ 35))}}
    End Function

    ''' <summary>The "Sess T" row on the screen, for the capture region in TalvaLin's settings.</summary>
    Public Function SessTRowOnScreen() As Rectangle
        Return RectangleToScreen(New Rectangle(0, ListTop, ListWidth, RowHeight))
    End Function

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Dim r = SessTRowOnScreen()
        Console.WriteLine($"""CaptureRegion"": {{ ""X"": {r.X}, ""Y"": {r.Y}, ""Width"": {r.Width}, ""Height"": {r.Height} }}")
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Left, Keys.Right
                startSeconds = CursorSeconds + If(keyData = Keys.Left, -0.1, 0.1) - clock.Elapsed.TotalSeconds
            Case Keys.Space
                ' Pausing keeps the cursor where it is; playing runs it on from there.
                startSeconds = CursorSeconds
                If clock.IsRunning Then clock.Reset() : ticker.Stop() Else clock.Start() : ticker.Start()
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Invalidate()
        Return True
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Dim t = CursorSeconds
        If t >= SessionSeconds AndAlso clock.IsRunning Then clock.Reset() : ticker.Stop() : startSeconds = t
        g.Clear(Color.FromArgb(48, 48, 48))
        TextRenderer.DrawText(g, "Channels", Font, New Point(8, 8), Color.White)
        g.FillRectangle(Brushes.White, 0, ListTop, ListWidth, ClientSize.Height - ListTop)
        Dim values = Rows(t)
        For i = 0 To values.GetUpperBound(0)
            Dim y = ListTop + i * RowHeight
            TextRenderer.DrawText(g, values(i, 0), Font, New Rectangle(8, y, 170, RowHeight), Color.Black, TextFormatFlags.VerticalCenter)
            TextRenderer.DrawText(g, values(i, 1), Font, New Rectangle(150, y, ListWidth - 158, RowHeight), Color.Black,
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.Right)
            g.DrawLine(Pens.Gainsboro, 0, y + RowHeight - 1, ListWidth, y + RowHeight - 1)
        Next
        ' The cursor over the session, on the graph area to the right of the list.
        Dim x = ListWidth + 10 + CInt((ClientSize.Width - ListWidth - 20) * t / SessionSeconds)
        g.DrawLine(Pens.Yellow, x, ListTop, x, ClientSize.Height - 8)
    End Sub
End Class
