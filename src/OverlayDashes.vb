''' <summary>
''' The "My Chron"- and "MoTeC"-style dashboard overlays. The existing renderer (OverlayRenderer)
''' draws the flat overlays - this module adds the two instrument-cluster layouts, and shares their
''' delta-bar and single-value helpers back with the renderer (which is why its pieces are internal).
''' Both dash styles honour the overlay options: gear, extras, delta, speed range and units; the MoTeC
''' layout also carries the g-circle, track map and pedals.
''' </summary>
Friend Module OverlayDashes

    ' Colour semantics used across the dash layouts:
    ' - green / red carry * the sign convention * - in delta-time, negative = ahead of reference = good
    '   (green) and positive = behind (red)
    ' - purple is reserved exclusively for the best-lap figures
    Friend ReadOnly Green As Color = Color.FromArgb(70, 215, 120)
    Friend ReadOnly Red As Color = Color.FromArgb(240, 90, 80)
    Friend ReadOnly Purple As Color = Color.FromArgb(190, 140, 240)

    ' the 1 px grid / divider line used inside (and between) the dashboard panels
    Friend ReadOnly LineColor As Color = Color.FromArgb(70, 255, 255, 255)

    Private resolvedFace As String

    ''' <summary>The UI font the system actually has - Bahnschrift if installed, else Segoe UI.</summary>
    Friend Function Face() As String
        ' The font list is scanned once and cached. If enumeration throws, Segoe UI is kept.
        If resolvedFace Is Nothing Then
            resolvedFace = "Segoe UI"
            Try
                For Each family In FontFamily.Families
                    If family.Name = "Bahnschrift" Then
                        resolvedFace = "Bahnschrift" : Exit For
                    End If
                Next
            Catch
            End Try
        End If
        Return resolvedFace
    End Function

    ''' <summary>A signed delta as the instruments show it - "-0.52" ahead (negative) / "+1.8" behind (positive); "--.--" when not in the lap yet.</summary>
    Friend Function FormatDelta(delta As Double?) As String
        If delta Is Nothing Then Return "--.--"
        Dim d = delta.Value, m = Math.Abs(d)
        ' The ±0.004 dead band matches the two-decimal rounding, so 0.003 prints "0.00" with no
        ' sign. Keep it in step with the thresholds in DeltaColor.
        Dim sign = If(d > 0.004, "+", If(d < -0.004, "-", ""))
        ' The number of decimals falls as the magnitude grows: 0.523 gives "0.52", 12.34 gives
        ' "12.3" and 123.4 gives "123". The sign is prefixed to the absolute value.
        Return sign & If(m >= 100, m.ToString("0"), If(m >= 10, m.ToString("0.0"), m.ToString("0.00")))
    End Function

    Friend Function DeltaColor(delta As Double?) As Color
        If delta Is Nothing Then Return OverlayRenderer.Caption
        Return If(delta.Value > 0.004, Red, If(delta.Value < -0.004, Green, Color.White))
    End Function

    ''' <summary>
    ''' The delta bar - a grooved trough centred on ZERO, with the fill growing from the centre to
    ''' whichever side the delta falls on (green = ahead / left, red = behind / right), using a
    ''' nice-number scale so the fill position stays meaningful.
    ''' </summary>
    Friend Sub DrawDeltaBar(g As Graphics, delta As Double?, x As Single, y As Single, w As Single, h As Single)
        Using trough As New SolidBrush(Color.FromArgb(70, 120, 140, 160))
            g.FillRectangle(trough, x, y, w, h)
        End Using
        Dim mid = x + w / 2
        If delta IsNot Nothing Then
            ' Dividing by the smallest nice scale at or above the magnitude keeps the fill
            ' readable. 0.7 s uses scale 1.0 for a 70 % fill, and 2.1 s uses scale 5 for 42 %. The
            ' clamp only bites above 60 s.
            Dim frac = CSng(Math.Max(-1.0, Math.Min(1.0, delta.Value / BarScale(Math.Abs(delta.Value)))))
            ' Fills under half a percent of the half-width are skipped.
            If Math.Abs(frac) > 0.005 Then
                Using fill As New SolidBrush(DeltaColor(delta))
                    ' A negative fraction starts the rectangle left of centre and flips the width
                    ' positive.
                    If frac > 0 Then g.FillRectangle(fill, mid, y, frac * w / 2, h) Else g.FillRectangle(fill, mid + frac * w / 2, y, -frac * w / 2, h)
                End Using
            End If
        End If
        ' The zero line is drawn last so it stays on top of the fill, and it overhangs the trough
        ' by 2 px.
        Using zero As New Pen(Color.FromArgb(200, 255, 255, 255), 1.5F)
            g.DrawLine(zero, mid, y - 2, mid, y + h + 2)
        End Using
    End Sub

    Private Function BarScale(magnitude As Double) As Double
        For Each nice In {0.5, 1.0, 2.0, 5.0, 10.0, 30.0}
            If magnitude <= nice Then Return nice
        Next
        ' Any delta beyond 30 s is measured against 60 s.
        Return 60.0
    End Function

    ''' <summary>True when the delta readouts are both enabled and have data behind them.</summary>
    Friend Function HasDelta(style As OverlaySettings, data As TelemetryData) As Boolean
        ' Data is tested for Nothing before Delta is read. Callers rely on this to use data freely
        ' inside a HasDelta block.
        Return style.ShowDelta AndAlso data IsNot Nothing AndAlso data.Delta IsNot Nothing
    End Function

#Region "Shared dash chrome"

    ''' <summary>The rounded panel frame every dash layout shares - the dark fill plus a thin rim.</summary>
    Friend Sub DrawDashPanel(g As Graphics, canvas As Size, style As OverlaySettings, rim As Color)
        Dim a = CInt(255 * style.Opacity)
        ' The path is inset half a pixel so the rim stroke is not clipped at the canvas edge.
        Using panel = OverlayRenderer.RoundedRect(New RectangleF(0.5F, 0.5F, canvas.Width - 1, canvas.Height - 1), 12)
            Using fill As New SolidBrush(Color.FromArgb(a, 4, 6, 9))
                g.FillPath(fill, panel)
            End Using
            ' The rim alpha never drops below 90, so the frame stays visible at low opacity.
            ' Opacity 0.2 gives a fill alpha of 51 and a rim alpha of 90.
            Using edge As New Pen(Color.FromArgb(Math.Max(a - 30, 90), rim), 1.2F)
                g.DrawPath(edge, panel)
            End Using
        End Using
    End Sub

    ''' <summary>A shaded, uppercase-labelled tile cell.</summary>
    Private Sub DrawTile(g As Graphics, r As RectangleF, label As String)
        Using tile = OverlayRenderer.RoundedRect(r, 6)
            Using fill As New SolidBrush(Color.FromArgb(16, 255, 255, 255))
                g.FillPath(fill, tile)
            End Using
            Using edge As New Pen(Color.FromArgb(90, 110, 125, 145), 1)
                g.DrawPath(edge, tile)
            End Using
        End Using
        If Not String.IsNullOrEmpty(label) Then
            OverlayRenderer.Text(g, label, 10, FontStyle.Bold, OverlayRenderer.Caption, r.X + 8, r.Y + 5, Single.NaN, Face)
        End If
    End Sub

#End Region

#Region "RPM strip"

    ''' <summary>The RPM strip's full-scale value - 15000 unless the telemetry (MaxRpm) says otherwise.</summary>
    Friend Function RpmTop(data As TelemetryData) As Integer
        ' MaxRpm is rounded up to the next thousand, so 12350 becomes 13000. A missing or
        ' non-positive MaxRpm gives 15000, and the floor of 1000 keeps the divisions by top in
        ' DrawRpmBar and the MoTeC scale away from zero.
        Return Math.Max(If(data IsNot Nothing AndAlso data.MaxRpm > 0, CInt(Math.Ceiling(data.MaxRpm / 1000)) * 1000, 15000), 1000)
    End Function

    ''' <summary>
    ''' A paddle-style segmented strip - green / amber / red bands from the left, unlit segments dimmed,
    ''' and when the rpm is in the redline band everything lit goes fully red.
    ''' </summary>
    Friend Sub DrawRpmBar(g As Graphics, x As Single, y As Single, w As Single, h As Single, rpm As Integer, top As Integer, segments As Integer, gap As Single)
        Dim segW = (w - (segments - 1) * gap) / segments
        ' CInt rounds rather than truncates: 9000 of 15000 on 36 segments is 21.6, which lights
        ' 22. The Min caps the count at the segment count when rpm overshoots top.
        Dim lit = CInt(Math.Min(1.0, rpm / top) * segments)
        ' The redline band starts above 94 % of full scale, for example above 14100 rpm at 15000.
        Dim redline = rpm > 0.94 * top
        For i = 0 To segments - 1
            Dim pos = (i + 1) / segments
            ' Each segment's band comes from its right-hand end: green below 66 %, amber below 84
            ' %, red beyond.
            Dim c = If(pos < 0.66, Color.FromArgb(60, 200, 110), If(pos < 0.84, Color.FromArgb(245, 180, 40), Color.FromArgb(235, 70, 60)))
            If redline AndAlso i < lit Then c = Color.FromArgb(235, 70, 60)
            ' Unlit segments keep their band colour at alpha 55, so the scale stays visible when
            ' idle.
            If i >= lit Then c = Color.FromArgb(55, c)
            Using b As New SolidBrush(c)
                g.FillRectangle(b, x + i * (segW + gap), y, segW, h)
            End Using
        Next
    End Sub

#End Region

#Region "Lap strings (shared label read)"

    ''' <summary>The "LAP n" label, the formatted time, and last/best-lap figures for the dash readouts.</summary>
    Friend Sub LapStrings(data As TelemetryData, t As Double, haveSample As Boolean,
                          ByRef label As String, ByRef time As String, ByRef last As String, ByRef best As String, ByRef bestNumber As String)
        ' These placeholders remain when there is no sample or no lap at t.
        label = "LAP" : time = "-:--.--" : last = "--" : best = "--" : bestNumber = ""
        Dim lap As Integer : Dim lapTime As Double
        If haveSample AndAlso data IsNot Nothing AndAlso data.GetLapAt(t, lap, lapTime) Then
            ' Lap 0 is the out lap.
            label = If(lap = 0, "OUT LAP", $"LAP {lap}")
            time = OverlayRenderer.FormatLapTime(lapTime)
            Dim lastLapTime As Double?, bestLapTime As Double?, bestIndex As Integer
            data.GetLastAndBestLap(lap, lastLapTime, bestLapTime, bestIndex)
            If lastLapTime IsNot Nothing Then last = OverlayRenderer.FormatLapTime(lastLapTime.Value)
            If bestLapTime IsNot Nothing Then
                best = OverlayRenderer.FormatLapTime(bestLapTime.Value)
                bestNumber = $"({bestIndex})"
            End If
        End If
    End Sub

#End Region

#Region "Speed / gear / centred text helpers"

    Friend Function SpeedText(sample As TelemetrySample?, useMph As Boolean) As String
        If sample Is Nothing Then Return "--"
        ' Speed is taken as km/h, and the factor converts to mph.
        Return (If(useMph, sample.Value.Speed * 0.621371, sample.Value.Speed)).ToString("0.0")
    End Function

    Friend Function GearText(sample As TelemetrySample?) As String
        If sample Is Nothing Then Return "-"
        Select Case sample.Value.Gear
            ' Any negative gear reads as reverse.
            Case Is < 0 : Return "R"
            Case 0 : Return "N"
            Case Else : Return sample.Value.Gear.ToString()
        End Select
    End Function

    ''' <summary>The X that centres a <paramref name="value"/> string drawn at <paramref name="px"/> within a cell spanning [left, left + width).</summary>
    Friend Function CentreX(g As Graphics, value As String, px As Single, fontStyle As FontStyle, left As Single, width As Single) As Single
        Return left + (width - OverlayRenderer.MeasureText(g, value, px, fontStyle, Face)) / 2
    End Function

    ''' <summary>Draws <paramref name="value"/> at <paramref name="px"/> but steps the size down until it fits <paramref name="maxWidth"/>.</summary>
    Friend Function DrawFitted(g As Graphics, value As String, px As Single, fontStyle As FontStyle, color As Color, x As Single, y As Single, maxWidth As Single) As Single
        Dim size = px
        ' The size steps down 1 px at a time but never below 8, so a very long value can still
        ' overflow maxWidth. The returned width lets callers place units or suffixes after the
        ' figure.
        Do While size > 8 AndAlso OverlayRenderer.MeasureText(g, value, size, fontStyle, Face) > maxWidth
            size -= 1
        Loop
        Return OverlayRenderer.Text(g, value, size, fontStyle, color, x, y, Single.NaN, Face)
    End Function

#End Region

#Region "The My Chron layout"

    ' The My Chron cluster - a 480 wide face carrying the RPM + LAP panels. The optional second ring
    ' (gear / extras) sits BELOW a horizontal divider; the LATG / LONG g-force tiles join that row
    ' whenever fewer than three other tiles are shown.

    Private Const MyChronWidth As Integer = 480

    ' the My Chron second-ring tiles in priority order - the gear and up to three extras, and the
    ' two g-forces as backfill
    Private Function MyChronTiles(style As OverlaySettings, data As TelemetryData) As List(Of String)
        Dim tiles As New List(Of String)
        ' With data present the list is never empty, because fewer than three tiles always pulls
        ' in the g-forces.
        If data Is Nothing Then Return tiles
        If style.ShowGear AndAlso data.HasGear Then tiles.Add("GEAR")
        If style.ShowExtras AndAlso data.Extras IsNot Nothing Then
            For i = 0 To Math.Min(3, data.Extras.Count) - 1 : tiles.Add("X" & i) : Next
        End If
        ' In a single-line If, every colon-separated statement belongs to the Then, so both
        ' g-force tiles are added or neither. The row therefore holds at most four tiles: gear
        ' plus three extras, or two tiles plus both g-forces.
        If tiles.Count < 3 Then tiles.Add("LATG") : tiles.Add("LONG")
        Return tiles
    End Function

    Friend Function MyChronSize(style As OverlaySettings, data As TelemetryData) As Size
        ' Keep these heights in step with the fixed y offsets in DrawMyChron: 200, then +54, then
        ' +62, so 316 with everything on.
        Const topArea = 200                              ' everything above the divider
        Dim h = topArea
        ' This is the 48 px tile row plus a 6 px gap, matching y += 54 in DrawMyChron. Change both
        ' together.
        If MyChronTiles(style, data).Count > 0 Then h += 54 ' divider + the row of lower tiles
        If HasDelta(style, data) Then h += 62            ' divider + the delta ladder
        Return New Size(MyChronWidth, h)
    End Function

    Friend Sub DrawMyChron(g As Graphics, canvas As Size, data As TelemetryData, t As Double, sample As TelemetrySample?, style As OverlaySettings)
        DrawDashPanel(g, canvas, style, Color.FromArgb(70, 85, 105))
        Dim rpm = If(sample Is Nothing, 0, sample.Value.RPM)

        ' --- the RPM strip and readout ---
        DrawRpmBar(g, 14, 12, canvas.Width - 28, 22, rpm, RpmTop(data), 36, 2)
        OverlayRenderer.Text(g, "RPM", 10, FontStyle.Bold, OverlayRenderer.Caption, 14, 40, Single.NaN, Face)
        OverlayRenderer.Text(g, If(sample Is Nothing, "----", rpm.ToString("N0")), 16, FontStyle.Bold, OverlayRenderer.Accent, 0, 36, canvas.Width - 14, Face)

        ' --- speed ---
        OverlayRenderer.Text(g, "SPEED", 10, FontStyle.Bold, OverlayRenderer.Caption, 14, 62, Single.NaN, Face)
        ' The 220 px limit keeps the speed left of the divider at x = 240.
        DrawFitted(g, SpeedText(sample, style.UseMph), 72, FontStyle.Bold, Color.White, 10, 70, 220)
        OverlayRenderer.Text(g, If(style.UseMph, "mph", "km/h"), 14, FontStyle.Regular, Color.FromArgb(206, 217, 229), 14, 148, Single.NaN, Face)
        If style.ShowMinMax AndAlso sample IsNot Nothing Then
            OverlayRenderer.DrawSpeedRange(g, data, t, style.UseMph, 228, 150, 12, Face, 0, 0, StringAlignment.Far)
        End If

        ' --- the lap readout (top-right) ---
        Dim lapLabel As String = "", lapTime As String = "", last As String = "", best As String = "", bestNumber As String = ""
        LapStrings(data, t, sample IsNot Nothing, lapLabel, lapTime, last, best, bestNumber)
        OverlayRenderer.Text(g, lapLabel, 10, FontStyle.Bold, OverlayRenderer.Caption, 252, 62, Single.NaN, Face)
        DrawFitted(g, lapTime, 52, FontStyle.Bold, Color.White, 248, 72, 220)
        OverlayRenderer.Text(g, "LAST", 10, FontStyle.Bold, OverlayRenderer.Caption, 252, 136, Single.NaN, Face)
        OverlayRenderer.Text(g, last, 20, FontStyle.Bold, Color.White, 252, 148, Single.NaN, Face)
        OverlayRenderer.Text(g, "BEST", 10, FontStyle.Bold, OverlayRenderer.Caption, 364, 136, Single.NaN, Face)
        Dim bw = OverlayRenderer.Text(g, best, 20, FontStyle.Bold, Purple, 364, 148, Single.NaN, Face)
        ' The lap number follows the best time, offset by the width Text returned.
        If bestNumber <> "" Then OverlayRenderer.Text(g, bestNumber, 12, FontStyle.Bold, OverlayRenderer.Caption, 364 + bw + 4, 154, Single.NaN, Face)

        ' --- the thin grid lines ---
        Using inner As New Pen(LineColor, 1)
            g.DrawLine(inner, 240, 60, 240, 184)
            g.DrawLine(inner, 14, 190, canvas.Width - 14, 190)
        End Using

        ' --- the layered rings - the optional second ring, then the delta ladder (purple is best-laps-only, so the ring stays neutral) ---
        Dim y As Single = 198
        Dim tiles = MyChronTiles(style, data)
        If tiles.Count > 0 Then
            Dim gap As Single = 6, tileW = (canvas.Width - 28 - gap * (tiles.Count - 1)) / tiles.Count
            For i = 0 To tiles.Count - 1
                Dim r = New RectangleF(14 + i * (tileW + gap), y, tileW, 48)
                Dim tName As String = "", tValue As String = "", tUnits As String = ""
                TileContent(tiles(i), data, t, sample, style, tName, tValue, tUnits)
                DrawTile(g, r, tName)
                ' 30 px is reserved for the units, which then follow the returned value width.
                Dim uw = DrawFitted(g, tValue, 24, FontStyle.Bold, Color.White, r.X + 8, r.Y + 17, tileW - 16 - If(tUnits = "", 0, 30))
                If tUnits <> "" Then OverlayRenderer.Text(g, tUnits, 11, FontStyle.Regular, Color.FromArgb(206, 217, 229), r.X + 12 + uw, r.Y + 28, Single.NaN, Face)
            Next
            y += 54
        End If
        If HasDelta(style, data) Then
            ' Without a sample the delta stays Nothing and shows "--.--" with an empty bar.
            Dim d = If(sample Is Nothing, Nothing, data.GetDeltaAt(t))
            OverlayRenderer.Text(g, "DELTA", 10, FontStyle.Bold, OverlayRenderer.Caption, 14, y + 6, Single.NaN, Face)
            OverlayRenderer.Text(g, "vs " & data.GetDeltaLabelAt(t), 11, FontStyle.Regular, OverlayRenderer.Caption, 14, y + 20, Single.NaN, Face)
            Dim s = FormatDelta(d)
            OverlayRenderer.Text(g, s, 32, FontStyle.Bold, DeltaColor(d), CentreX(g, s, 32, FontStyle.Bold, 0, canvas.Width), y - 2, Single.NaN, Face)
            DrawDeltaBar(g, d, 14, y + 40, canvas.Width - 28, 12)
        End If
    End Sub

#End Region

#Region "The MoTeC layout"

    ' A 640-wide widescreen cluster, dominated by a segmented RPM strip. A left block of tiles
    ' carries speed / rpm / lap / last-best, the centre cluster the gear (or speed) flanked by the
    ' pedals, the right cluster the g circle and / or the track map, and a footer row the delta and
    ' up to three extras.

    Private Const MotecWidth As Integer = 640

    ' the MoTeC footer width in units - two for the delta tile, one per extra riding the footer
    Private Function MotecBottomUnits(style As OverlaySettings, data As TelemetryData) As Integer
        Dim u = If(HasDelta(style, data), 2, 0)
        If style.ShowExtras AndAlso data IsNot Nothing AndAlso data.Extras IsNot Nothing Then u += Math.Min(3, data.Extras.Count)
        Return u
    End Function

    Friend Function MotecSize(style As OverlaySettings, data As TelemetryData) As Size
        ' The footer row runs from y 240 to 300, so 312 leaves the bottom margin. Without a
        ' footer, 244 ends just under the clusters, which reach 232.
        Return New Size(MotecWidth, If(MotecBottomUnits(style, data) > 0, 312, 244))
    End Function

    Friend Sub DrawMotec(g As Graphics, canvas As Size, data As TelemetryData, t As Double, sample As TelemetrySample?, style As OverlaySettings)
        DrawDashPanel(g, canvas, style, Color.FromArgb(75, 85, 100))
        Dim showGear = style.ShowGear AndAlso data IsNot Nothing AndAlso data.HasGear
        Dim rpm = If(sample Is Nothing, 0, sample.Value.RPM)
        Dim top = RpmTop(data)

        ' --- the RPM strip and scale - a tick label every thousand, every two thousand above 14k ---
        DrawRpmBar(g, 12, 10, canvas.Width - 24, 30, rpm, top, 64, 1.5F)
        ' For example, a top of 16000 gives 16 > 14, so only even thousands are labelled.
        Dim labelEvery = If(top / 1000 > 14, 2, 1)
        Dim span = canvas.Width - 24
        ' The loop is inclusive, so the full-scale figure gets a label at the right end.
        For k = 0 To top \ 1000
            If k Mod labelEvery <> 0 Then Continue For
            ' With span 616 and top 15000, k = 5 lands at 12 + 616·5000/15000 ≈ 217.3.
            Dim txt = k.ToString(), x = 12 + span * k * 1000.0F / top
            Dim w = OverlayRenderer.MeasureText(g, txt, 10, FontStyle.Regular, Face)
            ' Labels are clamped inside the strip, so the 0 and top labels align to the edges
            ' instead of centring on their ticks.
            OverlayRenderer.Text(g, txt, 10, FontStyle.Regular, OverlayRenderer.Caption, Math.Min(Math.Max(12, x - w / 2), canvas.Width - 12 - w), 43, Single.NaN, Face)
        Next

        ' --- the lap strings ---
        Dim lapLabel As String = "", lapTime As String = "", last As String = "", best As String = "", bestNumber As String = ""
        LapStrings(data, t, sample IsNot Nothing, lapLabel, lapTime, last, best, bestNumber)

        ' --- the left block: speed lives here only when the gear takes the centre cluster; the
        '     tiles share the cluster's height evenly ---
        Dim tiles As New List(Of String)
        ' Speed goes in the left block only when the gear takes the centre cluster. Otherwise the
        ' centre shows speed.
        If showGear Then tiles.Add("SPEED")
        tiles.Add("RPM") : tiles.Add("LAP") : tiles.Add("LASTBEST")
        ' Four tiles give (170 - 18) / 4 = 38 px cells and 22 px figures. Three tiles give about
        ' 52.7 px cells, where the figure caps at 34.
        Dim gap As Single = 6, cellH = (170 - gap * (tiles.Count - 1)) / tiles.Count, bigH = Math.Min(34, cellH - 16)
        For i = 0 To tiles.Count - 1
            Dim r = New RectangleF(12, 62 + i * (cellH + gap), 188, cellH)
            Select Case tiles(i)
                Case "SPEED"
                    DrawTile(g, r, If(style.UseMph, "SPEED  mph", "SPEED  km/h"))
                    Dim sw = DrawFitted(g, SpeedText(sample, style.UseMph), bigH, FontStyle.Bold, Color.White, r.X + 8, r.Y + 15, r.Width - 16)
                    If style.ShowMinMax AndAlso sample IsNot Nothing Then OverlayRenderer.DrawSpeedRange(g, data, t, style.UseMph, r.Right - 8, r.Y + 15 + (bigH - 16) * 0.92F, 16, Face, r.Width - 28 - sw, 11, StringAlignment.Far)
                Case "RPM"
                    DrawTile(g, r, "RPM")
                    DrawFitted(g, If(sample Is Nothing, "----", rpm.ToString("N0")), bigH, FontStyle.Bold, OverlayRenderer.Accent, r.X + 8, r.Y + 15, r.Width - 16)
                Case "LAP"
                    DrawTile(g, r, lapLabel)
                    DrawFitted(g, lapTime, bigH, FontStyle.Bold, Color.White, r.X + 8, r.Y + 15, r.Width - 16)
                Case Else ' LAST | BEST share one tile
                    DrawTile(g, r, "LAST")
                    OverlayRenderer.Text(g, "BEST", 10, FontStyle.Bold, OverlayRenderer.Caption, r.X + 98, r.Y + 5, Single.NaN, Face)
                    ' The figure size follows the cell height, so short cells shrink the LAST and
                    ' BEST figures too: 38 px cells give 20.
                    Dim lw = Math.Min(20, cellH - 16)
                    DrawFitted(g, last, lw, FontStyle.Bold, Color.White, r.X + 8, r.Y + 15, 84)
                    DrawFitted(g, best, lw, FontStyle.Bold, Purple, r.X + 98, r.Y + 15, 84)
            End Select
        Next

        ' --- the centre cluster: the gear when it is showing, else the speed with its range figures
        '     underneath ---
        Dim cluster = New RectangleF(212, 62, 216, 170)
        DrawTile(g, cluster, If(showGear, "GEAR", If(style.UseMph, "SPEED  mph", "SPEED  km/h")))
        Dim centre = If(showGear, GearText(sample), SpeedText(sample, style.UseMph))
        Dim spx As Single = If(showGear, 128, 64)
        ' The 60 px margin keeps the centre figure clear of the 14 px pedal bars that sit 10 px
        ' inside each side of the cluster.
        Do While spx > 20 AndAlso OverlayRenderer.MeasureText(g, centre, spx, FontStyle.Bold, Face) > cluster.Width - 60
            spx -= 2
        Loop
        Dim cw = OverlayRenderer.MeasureText(g, centre, spx, FontStyle.Bold, Face)
        ' The line height is approximated as 1.3 × the pixel size to centre the figure vertically.
        OverlayRenderer.Text(g, centre, spx, FontStyle.Bold, Color.White, cluster.X + (cluster.Width - cw) / 2, cluster.Y + (cluster.Height - spx * 1.3F) / 2 + 4, Single.NaN, Face)
        If Not showGear AndAlso style.ShowMinMax AndAlso sample IsNot Nothing Then
            OverlayRenderer.DrawSpeedRange(g, data, t, style.UseMph, cluster.X + cluster.Width / 2, cluster.Bottom - 28, 18, Face, cluster.Width - 64, 12, StringAlignment.Center)
        End If
        ' pedals - slim vertical bars flanking the central cluster; a pedal the data lacks is left out
        If OverlayRenderer.WantsPedals(data, style) Then
            ' 26 px is left above for the tile caption and 26 px below for the BRK/THR captions
            ' drawn under each bar.
            Dim pedTop = cluster.Y + 26, pedH = cluster.Height - 52
            ' Brake is passed through as a 0..1 fraction, while throttle is divided by 100.
            ' DrawVerticalBar clamps both to 0..1.
            If data.HasBrake Then DrawVerticalBar(g, cluster.X + 10, pedTop, 14, pedH, If(sample Is Nothing, 0.0, sample.Value.Brake), Color.FromArgb(235, 55, 55), "BRK")
            If data.HasThrottle Then DrawVerticalBar(g, cluster.Right - 24, pedTop, 14, pedH, If(sample Is Nothing, 0.0, sample.Value.Throttle / 100.0), Green, "THR")
        End If

        ' --- g circle and track map share the right cluster; g stacks on top of the map when both
        '     are on, the map alone fills the panel ---
        Dim gCluster = New RectangleF(440, 62, 188, 170)
        If style.ShowGCircle OrElse style.ShowMap Then
            DrawTile(g, gCluster, If(style.ShowGCircle, "G FORCE", "TRACK"))
            If style.ShowGCircle Then
                OverlayRenderer.DrawGCircle(g, data, t, sample, If(style.FeltForce, -1.0, 1.0), 534, 116, 38, 13)
                ' The map strip sits under the g circle and ends at 228, inside the cluster bottom
                ' of 232.
                If style.ShowMap Then OverlayRenderer.DrawMap(g, data, sample, New RectangleF(450, 186, 168, 42))
            Else
                OverlayRenderer.DrawMap(g, data, sample, New RectangleF(450, 82, 168, 140))
            End If
        End If

        ' --- the bottom row of tiles: the delta (two units wide) and up to three selected extras ---
        Dim bottomUnits = MotecBottomUnits(style, data)
        If bottomUnits > 0 Then
            Dim bottomY As Single = 240
            ' Gaps are counted per tile, not per unit, so the delta tile gets two units of width
            ' but only one gap. Delta plus three extras: (616 - 3·6) / 5 = 119.6, so the delta is
            ' 239.2 wide and the row fills exactly 616.
            Dim unitW = (canvas.Width - 24 - gap * ((If(HasDelta(style, data), 1, 0) + Math.Min(3, If(style.ShowExtras AndAlso data IsNot Nothing AndAlso data.Extras IsNot Nothing, data.Extras.Count, 0))) - 1)) / bottomUnits
            Dim bx As Single = 12
            If HasDelta(style, data) Then
                Dim deltaR = New RectangleF(bx, bottomY, unitW * 2, 60)
                Dim d = If(sample Is Nothing, Nothing, data.GetDeltaAt(t))
                DrawTile(g, deltaR, "DELTA  vs " & data.GetDeltaLabelAt(t))
                ' The delta text is capped at 96 px so it ends before the bar, which starts 112 px
                ' in.
                DrawFitted(g, FormatDelta(d), 30, FontStyle.Bold, DeltaColor(d), deltaR.X + 8, deltaR.Y + 18, 96)
                DrawDeltaBar(g, d, deltaR.X + 112, deltaR.Y + 28, deltaR.Width - 124, 14)
                bx += deltaR.Width + gap
            End If
            If style.ShowExtras AndAlso data IsNot Nothing AndAlso data.Extras IsNot Nothing Then
                For extraIndex = 0 To Math.Min(3, data.Extras.Count) - 1
                    Dim extraR = New RectangleF(bx, bottomY, unitW, 60)
                    Dim tName As String = "", tValue As String = "", tUnits As String = ""
                    TileContent("X" & extraIndex, data, t, sample, style, tName, tValue, tUnits)
                    DrawTile(g, extraR, tName)
                    Dim vw = DrawFitted(g, tValue, 28, FontStyle.Bold, Color.White, extraR.X + 8, extraR.Y + 20, extraR.Width - 16 - If(tUnits = "", 0, 28))
                    If tUnits <> "" Then OverlayRenderer.Text(g, tUnits, 11, FontStyle.Regular, Color.FromArgb(206, 217, 229), extraR.X + 12 + vw, extraR.Y + 36, Single.NaN, Face)
                    bx += unitW + gap
                Next
            End If

        End If

    End Sub

#End Region

#Region "Tile content (shared by the My Chron rings and the MoTeC bottom row)"

    ''' <summary>
    ''' The value tile for one key - "LATG"/"LONG" for the g forces, "GEAR", or "X0".."X2"
    ''' for the selected extras. Fills <paramref name="name"/>, <paramref name="value"/> and (for
    ''' the g forces and extras) <paramref name="units"/>.
    ''' </summary>
    Friend Sub TileContent(key As String, data As TelemetryData, t As Double, sample As TelemetrySample?,
                           style As OverlaySettings, ByRef name As String, ByRef value As String, ByRef units As String)
        ' Units start empty because the GEAR branch does not set them. Every branch sets name and
        ' value.
        units = ""
        Select Case key
            Case "LATG"
                name = "LAT G"
                ' In the three-section format, a value that rounds to zero uses the third section,
                ' so -0.001 shows "0.00" rather than "-0.00". FeltForce flips the sign, as it does
                ' for the g circle.
                value = If(sample Is Nothing, "--", (sample.Value.LatG * If(style.FeltForce, -1.0, 1.0)).ToString("+0.00;-0.00;0.00"))
                units = "g"
            Case "LONG"
                name = "LON G"
                value = If(sample Is Nothing, "--", (sample.Value.LonGacc * If(style.FeltForce, -1.0, 1.0)).ToString("+0.00;-0.00;0.00"))
                units = "g"
            Case "GEAR"
                name = "GEAR"
                value = GearText(sample)
            Case Else ' "X0".."X2" - the extras, named uppercase like the rest of the dashboard
                ' The index after "X" is read back from the key. Callers only build keys below
                ' Min(3, Extras.Count).
                Dim extraIndex = CInt(key.Substring(1)), extra = data.Extras(extraIndex)
                name = extra.Name.ToUpperInvariant()
                Dim v = data.GetExtraAt(extraIndex, t)
                value = If(v Is Nothing, "--", OverlayRenderer.FormatExtraValue(v.Value))
                units = If(String.IsNullOrWhiteSpace(extra.Units), "", extra.Units.Trim())
        End Select
        ' whatever any custom extras throws at the narrow strip, a label stays on one line
        If name.Length > 14 Then name = name.Substring(0, 13) & "…"
    End Sub

#End Region

#Region "Pedal bars"

    Private Sub DrawVerticalBar(g As Graphics, x As Single, y As Single, w As Single, h As Single, value As Double, fill As Color, caption As String)
        Using bg As New SolidBrush(Color.FromArgb(70, 120, 140, 160))
            g.FillRectangle(bg, x, y, w, h)
        End Using
        ' The value is clamped to 0..1, and a zero fill is skipped. The fill grows up from the
        ' bottom.
        Dim fillH = CSng(h * Math.Max(0, Math.Min(1, value)))
        If fillH > 0 Then
            Using b As New SolidBrush(fill)
                g.FillRectangle(b, x, y + h - fillH, w, fillH)
            End Using
        End If
        Using rim As New Pen(Color.FromArgb(150, 170, 190, 210), 1)
            g.DrawRectangle(rim, x, y, w, h)
        End Using
        Dim cw = OverlayRenderer.MeasureText(g, caption, 8, FontStyle.Bold, Face)
        OverlayRenderer.Text(g, caption, 8, FontStyle.Bold, OverlayRenderer.Caption, x + w / 2 - cw / 2, y + h + 3, Single.NaN, Face)
    End Sub

#End Region

End Module
