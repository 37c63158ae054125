' Stand-in for AiM Race Studio 3's window, which can't run here. It opens a stand-in session file (the
' plain-text .xrk format that stubs/xrk reads) and shows what TalvaLin reads off Race Studio's screen,
' worked out from the file's own samples at a cursor: the window title with the session's track,
' vehicle and start; at the top of the channel list, the sessions panel (the session's header row,
' its lap times and the orange active mark); then the channel rows with their values at the cursor.
' Left/Right move the cursor by 0.1 s, Space plays and pauses it in real time.
' Arguments: session.xrk [x y [start seconds]] [--no-time] (the title without vehicle and time).
Imports System.Globalization

Public Class ChannelListForm
    Inherits Form

    Private Const ListTop As Integer = 120, RowHeight As Integer = 22, LapRowHeight As Integer = 20
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly Orange As New SolidBrush(Color.FromArgb(255, 140, 0))

    Private Class Channel
        Public Name, Units As String
        Public ReadOnly T As New List(Of Double), V As New List(Of Double)

        ' The value at time t, straight between the samples either side.
        Public Function ValueAt(time As Double) As Double
            Dim i = T.FindIndex(Function(x) x >= time)
            If i < 0 Then Return V(V.Count - 1)
            If i = 0 OrElse T(i) = time Then Return V(i)
            Return V(i - 1) + (V(i) - V(i - 1)) * (time - T(i - 1)) / (T(i) - T(i - 1))
        End Function
    End Class

    Private vehicle As String = "", track As String = "", start As DateTime, duration As Double
    Private ReadOnly laps As New List(Of Double), channels As New List(Of Channel)

    ' The cursor is startSeconds plus the time the clock has run since it was last started.
    Private startSeconds As Double = 83.45
    Private ReadOnly clock As New Diagnostics.Stopwatch()
    Private ReadOnly ticker As New Timer With {.Interval = 40}

    Public Shared Sub Main(args As String())
        Dim noTime = args.Contains("--no-time")
        args = args.Where(Function(a) a <> "--no-time").ToArray()
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: Rs3StandIn.exe session.xrk [x y [start seconds]] [--no-time]")
            Environment.Exit(2)
        End If
        Dim form As New ChannelListForm(args(0), noTime)
        If args.Length >= 3 Then form.Location = New Point(CInt(args(1)), CInt(args(2)))
        If args.Length >= 4 Then form.startSeconds = Double.Parse(args(3), Inv)
        Application.Run(form)
    End Sub

    Public Sub New(sessionPath As String, noTime As Boolean)
        ReadSession(sessionPath)
        startSeconds = Math.Min(startSeconds, duration)
        Text = If(noTime, $"Race Studio 3 [Track - {track}]",
                  $"Race Studio 3 [Track - {track} - {vehicle} - {start.ToString("yyyy, MMM d h:mm tt", Inv)}]")
        StartPosition = FormStartPosition.Manual
        Location = New Point(40, 40)
        ClientSize = New Size(1200, Math.Max(480, ChannelsTop + (4 + channels.Count) * RowHeight + 16))
        Font = New Font("Segoe UI", 9)
        DoubleBuffered = True
        AddHandler ticker.Tick, Sub() Invalidate()
    End Sub

    ' Reads the stand-in session format: "key: value" lines, "channel: name|units|group" and the
    ' channel's "seconds value" samples below it.
    Private Sub ReadSession(path As String)
        Dim lines = IO.File.ReadAllLines(path)
        If lines.Length = 0 OrElse lines(0) <> "XRK STAND-IN" Then Throw New IO.InvalidDataException(path & ": not a stand-in session file")
        For Each line In lines.Skip(1).Where(Function(l) l.Trim() <> "")
            Dim colon = line.IndexOf(":"c)
            If colon < 0 Then
                Dim parts = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                channels.Last().T.Add(Double.Parse(parts(0), Inv))
                channels.Last().V.Add(Double.Parse(parts(1), Inv))
                duration = Math.Max(duration, channels.Last().T.Last())
                Continue For
            End If
            Dim value = line.Substring(colon + 1).Trim()
            Select Case line.Substring(0, colon)
                Case "vehicle" : vehicle = value
                Case "track" : track = value
                Case "date" : start = DateTime.ParseExact(value, "yyyy-MM-dd HH:mm:ss", Inv)
                Case "laps"
                    laps.AddRange(value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Double.Parse(s, Inv)))
                    duration = Math.Max(duration, laps.Last())
                Case "channel"
                    Dim head = value.Split("|"c)
                    channels.Add(New Channel With {.Name = head(0), .Units = head(1)})
            End Select
        Next
    End Sub

    Private ReadOnly Property ListWidth As Integer
        Get
            Return ClientSize.Width \ 4 - 8
        End Get
    End Property

    ' The sessions panel: its label, the session's header row, then a row per lap.
    Private ReadOnly Property ChannelsTop As Integer
        Get
            Return ListTop + 2 * RowHeight + laps.Count * LapRowHeight + 8
        End Get
    End Property

    Private ReadOnly Property CursorSeconds As Double
        Get
            Return Math.Max(0, Math.Min(duration, startSeconds + clock.Elapsed.TotalSeconds))
        End Get
    End Property

    ' The channel rows at time t: session time, GPS position and speed first, then the file's others.
    Private Function Rows(t As Double) As List(Of String())
        Dim result As New List(Of String()) From {New String() {"Sess T [s]", t.ToString("F3", Inv)}}
        Dim first = {"GPS Latitude", "GPS Longitude", "GPS Speed"}
        For Each c In channels.OrderBy(Function(x) If(Array.IndexOf(first, x.Name) < 0, first.Length, Array.IndexOf(first, x.Name)))
            Dim v = c.ValueAt(t)
            If c.Name = "GPS Speed" Then
                result.Add({"GPS Speed [km/h]", (If(c.Units = "m/s", v * 3.6, v)).ToString("F1", Inv)})
            Else
                result.Add({c.Name & If(c.Units = "", "", $" [{c.Units}]"), v.ToString(If(c.Name.StartsWith("GPS L"), "F6", "0.###"), Inv)})
            End If
        Next
        Return result
    End Function

    ''' <summary>The "Sess T" row on the screen, for the capture region in TalvaLin's settings.</summary>
    Public Function SessTRowOnScreen() As Rectangle
        Return RectangleToScreen(New Rectangle(0, ChannelsTop, ListWidth, RowHeight))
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
        If t >= duration AndAlso clock.IsRunning Then clock.Reset() : ticker.Stop() : startSeconds = t
        g.Clear(Color.FromArgb(48, 48, 48))
        TextRenderer.DrawText(g, "Channels", Font, New Point(8, ListTop - 24), Color.White)
        g.FillRectangle(Brushes.White, 0, ListTop, ListWidth, ClientSize.Height - ListTop)

        ' Sessions panel: its label centred over the list, the active mark at the right end of each lap row.
        TextRenderer.DrawText(g, "Sessions Loaded", Font, New Rectangle(0, ListTop, ListWidth, RowHeight), Color.Black, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        TextRenderer.DrawText(g, $"{vehicle} - {start.ToString("yyyy, MMM d h:mm tt", Inv)}", Font, New Point(8, ListTop + RowHeight + 4), Color.Black)
        For i = 0 To laps.Count - 1
            Dim y = ListTop + 2 * RowHeight + i * LapRowHeight
            Dim lapEnd = If(i + 1 < laps.Count, laps(i + 1), duration)
            Dim lap = TimeSpan.FromSeconds(Math.Round(lapEnd - laps(i), 3))
            TextRenderer.DrawText(g, $"{CInt(Math.Floor(lap.TotalMinutes))}:{lap.Seconds:00}.{lap.Milliseconds:000}", Font, New Point(24, y + 2), Color.Black)
            g.FillEllipse(Orange, ListWidth - 18, y + 5, 10, 10)
        Next
        g.DrawLine(Pens.Gray, 0, ChannelsTop - 4, ListWidth, ChannelsTop - 4)

        Dim values = Rows(t)
        For i = 0 To values.Count - 1
            Dim y = ChannelsTop + i * RowHeight
            TextRenderer.DrawText(g, values(i)(0), Font, New Rectangle(8, y, 170, RowHeight), Color.Black, TextFormatFlags.VerticalCenter)
            TextRenderer.DrawText(g, values(i)(1), Font, New Rectangle(150, y, ListWidth - 158, RowHeight), Color.Black,
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.Right)
            g.DrawLine(Pens.Gainsboro, 0, y + RowHeight - 1, ListWidth, y + RowHeight - 1)
        Next
        ' The cursor over the session, on the graph area to the right of the list.
        Dim x = ListWidth + 10 + CInt((ClientSize.Width - ListWidth - 20) * t / Math.Max(duration, 1))
        g.DrawLine(Pens.Yellow, x, ListTop, x, ClientSize.Height - 8)
    End Sub
End Class
