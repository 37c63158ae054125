' Lays out and draws a telemetry overlay as either a horizontal strip or a vertical column of
' block components. Blocks builds the ordered list of visible blocks and their lengths for the
' chosen orientation. NeededLength turns that list into a minimum canvas size for StripSize and
' ColumnSize, and Starts spreads the same list over the real canvas length. DrawStrip and
' DrawColumn paint the panel, hand each block's rectangle to DrawBlock, and then draw separators
' between neighbours. DrawBlock dispatches by key to the per-block drawers and passes a text scale
' of 1.0 in the column or StripSmallText in the strip.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D

Friend Module OverlayBars

    Private Const StripMinWidth As Integer = 1600
    Private Const StripHeight As Integer = 132
    Private Const StripPad As Integer = 16
    ''' <summary>
    ''' Strip blocks occupy y 14 to 118 of the 132-high strip.
    ''' </summary>
    Private Const StripTop As Single = 14
    Private Const StripBlockHeight As Single = 104
    Private Const ColumnWidth As Integer = 240
    Private Const ColumnMinHeight As Integer = 900
    Private Const ColumnPad As Integer = 14
    ''' <summary>
    ''' Used only when computing the minimum size; the gap actually drawn comes from Starts and the
    ''' real canvas length.
    ''' </summary>
    Private Const MinGap As Single = 18
    ''' <summary>
    ''' Multiplies caption and small-text sizes in strip blocks only; column blocks use a scale of
    ''' 1.0.
    ''' </summary>
    Private Const StripSmallText As Single = 1.18F
    Private ReadOnly SoftWhite As Color = Color.FromArgb(206, 217, 229)
    Private ReadOnly BrakeRed As Color = Color.FromArgb(235, 55, 55)

    ' Visible blocks in layout order, each with its length along the strip or column.
    ' In the column, GEAR and STEER share one block.
    Private Function Blocks(style As OverlaySettings, data As TelemetryData, vertical As Boolean) As List(Of (String, Single))
        Dim b As New List(Of (String, Single))
        ' When data is Nothing, gear and steering count as off, so later blocks can rely on data
        ' when these flags are true.
        Dim gear As Boolean = style.ShowGear AndAlso data IsNot Nothing AndAlso data.HasGear
        Dim steer As Boolean = style.ShowSteering AndAlso data IsNot Nothing AndAlso data.HasSteering
        ' In the column, RPM comes first; in the strip it follows GEAR and STEER.
        If vertical Then b.Add(("RPM", 64))
        b.Add(("SPEED", If(vertical, CSng(106), CSng(210))))
        If vertical Then
            ' One shared block if either gear or steering is on; DrawBlock decides at draw time
            ' whether to split it.
            If gear OrElse steer Then b.Add(("GEARSTEER", StripBlockHeight))
        Else
            If gear Then b.Add(("GEAR", CSng(84)))
            If steer Then b.Add(("STEER", CSng(96)))
            b.Add(("RPM", CSng(210)))
        End If
        If style.ShowLaps Then b.Add(("LAP", If(vertical, CSng(110), CSng(226))))
        If OverlayDashes.HasDelta(style, data) Then b.Add(("DELTA", If(vertical, CSng(94), CSng(210))))
        If vertical AndAlso OverlayRenderer.WantsPedals(data, style) Then b.Add(("PEDALS", CSng(88)))
        ' X0/X1/X2 extras — one block that internally splits into one row per live axis.
        If OverlayRenderer.WantsExtras(data, style) Then
            ' Block size depends on up to three axes. In the column, one axis gets 68, two get
            ' 2*34+4 = 72 and three get 106. In the strip, one axis gets 140 and more get 150.
            Dim n As Integer = Math.Min(3, data.Extras.Count)
            b.Add(("EXTRAS", If(vertical,
                If(n = 1, CSng(68), CSng(n * 34 + 4)),
                If(n = 1, CSng(140), CSng(150)))))
        End If
        ' Pedals sit before the extras in the column but after them in the strip.
        If Not vertical AndAlso OverlayRenderer.WantsPedals(data, style) Then b.Add(("PEDALS", CSng(190)))
        If style.ShowGCircle Then b.Add(("G", If(vertical, CSng(166), CSng(180))))
        If style.ShowMap AndAlso HasMap(data) Then b.Add(("MAP", If(vertical, CSng(156), CSng(200))))
        Return b
    End Function

    Private Function HasMap(data As TelemetryData) As Boolean
        ' A map needs at least 10 latitude points; missing data or a missing array counts as no
        ' map.
        Return data IsNot Nothing AndAlso data.MapLat IsNot Nothing AndAlso data.MapLat.Length >= 10
    End Function

    ' The length the content actually needs, floored to a minimum.
    Private Function NeededLength(items As List(Of (String, Single)), minimum As Integer, pad As Integer) As Integer
        ' The sum is block lengths plus one MinGap between each pair plus padding at both ends.
        ' For a strip of SPEED, RPM and LAP this is 646 + 36 + 32 = 714, which is floored up to
        ' 1600. An empty list still yields at least 2*pad.
        Dim sum As Single = items.Sum(Function(b) b.Item2) + MinGap * Math.Max(0, items.Count - 1) + 2 * pad
        Return Math.Max(minimum, CInt(Math.Ceiling(sum)))
    End Function

    ' Distribute a line of blocks along the strip: the free space becomes even gaps between the
    ' components; a single block is centred. Returns each block's start offset.
    Private Function Starts(items As List(Of (String, Single)), length As Integer, pad As Integer) As List(Of Single)
        Dim r As New List(Of Single)
        Dim sum As Single = items.Sum(Function(b) b.Item2)
        ' The free length after both pads is shared equally between the count-1 gaps. On a 1600
        ' strip with blocks totalling 646, that gives (1600 - 32 - 646) / 2 = 461.
        Dim gap As Single = If(items.Count > 1, (length - 2 * pad - sum) / (items.Count - 1), 0)
        ' A single block ignores the pad and is centred: one 210 block on a 1600 canvas starts at
        ' 695. An empty list returns no offsets.
        Dim x As Single = If(items.Count > 1, CSng(pad), CSng((length - sum) / 2))
        For Each b In items
            r.Add(x)
            x += b.Item2 + gap
        Next
        Return r
    End Function

    ' Minimum element (strip) size — the width the layout needs, floored to a minimum.
    Friend Function StripSize(style As OverlaySettings, data As TelemetryData) As Size
        ' The width grows with the content; the height is fixed at 132.
        Return New Size(NeededLength(Blocks(style, data, False), StripMinWidth, StripPad), StripHeight)
    End Function

    ' Minimum element (column) size — the height the layout needs, floored to a minimum.
    Friend Function ColumnSize(style As OverlaySettings, data As TelemetryData) As Size
        ' The width is fixed at 240; only the height follows the content.
        Return New Size(ColumnWidth, NeededLength(Blocks(style, data, True), ColumnMinHeight, ColumnPad))
    End Function

    ' Draws the strip — the whole canvas as one bar of block components.
    Friend Sub DrawStrip(g As Graphics, canvas As Size, data As TelemetryData, t As Double,
                         sample As TelemetrySample?, style As OverlaySettings)
        ' The panel is painted first so that every block draws on top of it.
        OverlayDashes.DrawDashPanel(g, canvas, style, Color.FromArgb(70, 85, 105))
        Dim layout = Blocks(style, data, False)
        ' Offsets use the real canvas width, not StripSize, so a wider canvas only widens the
        ' gaps.
        Dim offsets = Starts(layout, canvas.Width, StripPad)
        For i As Integer = 0 To layout.Count - 1
            ' All strip blocks share the same top and height; only x and width vary.
            DrawBlock(g, layout(i).Item1, New RectangleF(offsets(i), StripTop, layout(i).Item2, StripBlockHeight), False, data, t, sample, style)
        Next
        ' Thin separators between the components.
        Using ln As New Pen(OverlayDashes.LineColor, 1)
            For i As Integer = 0 To layout.Count - 2
                ' Each separator sits midway between one block's end and the next block's start. A
                ' block ending at 226 with the next starting at 687 gives x = 456.5.
                Dim x As Single = (offsets(i) + layout(i).Item2 + offsets(i + 1)) / 2
                ' Separators span y 18 to 114, inside the 14 to 118 block band.
                g.DrawLine(ln, x, 18, x, 114)
            Next
        End Using
    End Sub

    ' Draws the column — the whole canvas as one tower of block components.
    Friend Sub DrawColumn(g As Graphics, canvas As Size, data As TelemetryData, t As Double,
                          sample As TelemetrySample?, style As OverlaySettings)
        OverlayDashes.DrawDashPanel(g, canvas, style, Color.FromArgb(70, 85, 105))
        Dim layout = Blocks(style, data, True)
        ' Column offsets are spread along the canvas height with a pad of 14.
        Dim offsets = Starts(layout, canvas.Height, ColumnPad)
        ' The column blocks start at x = 14 and are 28 narrower than the canvas,
        ' leaving 14 on each side. A 240 canvas gives blocks 212 wide.
        Dim w As Integer = canvas.Width - 28
        For i As Integer = 0 To layout.Count - 1
            DrawBlock(g, layout(i).Item1, New RectangleF(14, offsets(i), CSng(w), layout(i).Item2), True, data, t, sample, style)
        Next
        Using ln As New Pen(OverlayDashes.LineColor, 1)
            For i As Integer = 0 To layout.Count - 2
                Dim y As Single = (offsets(i) + layout(i).Item2 + offsets(i + 1)) / 2
                ' Horizontal separators run from x 18 to canvas width minus 18.
                g.DrawLine(ln, 18, y, CSng(canvas.Width - ColumnPad - 4), y)
            Next
        End Using
    End Sub

    ' Draws a placeholder note (e.g. "Stream stopped") when there is nothing to render.
    Friend Sub DrawNotice(g As Graphics, canvas As Size, notice As String)
        ' The box width is the italic text width plus 14, giving the 7-pixel left inset used for
        ' the text below.
        Dim w As Single = OverlayRenderer.MeasureText(g, notice, 11, FontStyle.Italic, "Segoe UI") + 14
        ' The box is pinned to the bottom-left corner: 8 in from the left, its top 26 above the
        ' bottom, and 19 high.
        Dim r As New RectangleF(8, canvas.Height - 26, w, 19)
        Using p As GraphicsPath = OverlayRenderer.RoundedRect(r, 6)
            ' A nearly opaque dark fill (alpha 225) keeps the note readable over any background.
            Using b As New SolidBrush(Color.FromArgb(225, 4, 6, 9))
                g.FillPath(b, p)
            End Using
        End Using
        OverlayRenderer.Text(g, notice, 11, FontStyle.Italic, OverlayRenderer.Accent, r.X + 7, r.Y + 3, Single.NaN,
            "Segoe UI")
    End Sub

    ' Draws a block component by key. Strip blocks use a fixed small-text ratio so everything
    ' stays legible.
    Private Sub DrawBlock(g As Graphics, key As String, r As RectangleF, vertical As Boolean,
                          data As TelemetryData, t As Double, sample As TelemetrySample?, style As OverlaySettings)
        ' Column blocks draw at scale 1.0; strip blocks are scaled by StripSmallText.
        Dim s As Single = If(vertical, CSng(1.0), StripSmallText)
        Select Case key
            Case "RPM" : DrawRpmBlock(g, r, vertical, data, sample, s)
            Case "SPEED" : DrawSpeedBlock(g, r, data, t, sample, style, s)
            Case "GEAR" : DrawGearBlock(g, r, sample, s)
            Case "STEER" : DrawSteerBlock(g, r, data, sample, s)
            Case "GEARSTEER"
                ' Column combination: gear and steering share one full-width block.
                Dim gear As Boolean = style.ShowGear AndAlso data.HasGear
                Dim steer As Boolean = style.ShowSteering AndAlso data.HasSteering
                If gear AndAlso steer Then
                    ' Each half gives up 6 pixels, leaving a 12-pixel gap. A 212-wide column block
                    ' yields two 100-wide halves, with steering starting at x + 112.
                    Dim half As Single = r.Width / 2
                    DrawGearBlock(g, New RectangleF(r.X, r.Y, half - 6, r.Height), sample, s)
                    DrawSteerBlock(g, New RectangleF(r.X + half + 6, r.Y, half - 6, r.Height), data, sample, s)
                ElseIf gear Then
                    DrawGearBlock(g, r, sample, s)
                Else
                    ' Reaching this branch means steering alone is on, since the block exists only
                    ' when gear or steering is on.
                    DrawSteerBlock(g, r, data, sample, s)
                End If
            Case "LAP" : DrawLapBlock(g, r, data, t, sample, s)
            Case "DELTA" : DrawDeltaBlock(g, r, vertical, data, t, sample, s)
            Case "PEDALS" : DrawPedalsBlock(g, r, data, sample, s)
            Case "G" : DrawGBlock(g, r, vertical, data, t, sample, style, s)
            ' The map is inset by 4 pixels on every side of its block.
            Case "MAP" : OverlayRenderer.DrawMap(g, data, sample, RectangleF.Inflate(r, -4, -4))
            Case "EXTRAS" : DrawExtrasBlock(g, r, vertical, data, t, sample, style, s)
        End Select
    End Sub

    ' Bold block caption, fitted to a maximum width.
    Private Sub Caption(g As Graphics, text As String, x As Single, y As Single, s As Single,
                        Optional maxWidth As Single = 400)
        ' The caption size is 10*s, which is 11.8 in the strip and 10 in the column.
        OverlayDashes.DrawFitted(g, text, 10 * s, FontStyle.Bold, OverlayRenderer.Caption, x, y, maxWidth)
    End Sub

    Private Sub DrawRpmBlock(g As Graphics, r As RectangleF, vertical As Boolean, data As TelemetryData, sample As TelemetrySample?, s As Single)
        ' Without a sample, rpm is 0 so the bar draws empty, and the number reads "----".
        Dim rpm As Integer = If(sample.HasValue, sample.Value.RPM, 0)
        Dim rpmText As String = If(sample.HasValue, rpm.ToString("N0"), "----")
        If vertical Then
            ' Bar on top, caption and right-aligned number below it.
            OverlayDashes.DrawRpmBar(g, r.X, r.Y + 4, r.Width, 22, rpm, OverlayDashes.RpmTop(data), 20, 2)
            Caption(g, "RPM", r.X, r.Y + 38, s)
            OverlayRenderer.Text(g, rpmText, 24, FontStyle.Bold, OverlayRenderer.Accent, 0, r.Y + 32, r.Right, OverlayDashes.Face())
        Else
            Caption(g, "RPM", r.X, r.Y + 2, s)
            OverlayDashes.DrawRpmBar(g, r.X, r.Y + 18, r.Width, 20, rpm, OverlayDashes.RpmTop(data), 16, 2)
            ' In the strip, the number at size 50 is fitted to the block width and nudged 2 pixels
            ' left.
            OverlayDashes.DrawFitted(g, rpmText, 50, FontStyle.Bold, OverlayRenderer.Accent, r.X - 2, r.Y + 42, r.Width)
        End If
    End Sub

    Private Sub DrawSpeedBlock(g As Graphics, r As RectangleF, data As TelemetryData, t As Double,
                               sample As TelemetrySample?, style As OverlaySettings, s As Single)
        Caption(g, If(style.UseMph, "SPEED  mph", "SPEED  km/h"), r.X, r.Y + 2, s)
        OverlayDashes.DrawFitted(g, OverlayDashes.SpeedText(sample, style.UseMph), 60, FontStyle.Bold, Color.White, r.X - 2, r.Y + 14, r.Width)
        ' The min/max range is drawn only with a live sample. It sits at the bottom right, one
        ' 20*s row high, aligned far.
        If style.ShowMinMax AndAlso sample.HasValue Then
            OverlayRenderer.DrawSpeedRange(g, data, t, style.UseMph, r.Right, r.Bottom - 3 - 20 * s,
                20 * s, OverlayDashes.Face(), r.Width, 13 * s, StringAlignment.Far)
        End If
    End Sub

    Private Sub DrawGearBlock(g As Graphics, r As RectangleF, sample As TelemetrySample?, s As Single)
        Caption(g, "GEAR", r.X, r.Y + 2, s)
        Dim gearText As String = OverlayDashes.GearText(sample)
        ' CentreX centres the gear text horizontally within the block width.
        OverlayRenderer.Text(g, gearText, 72, FontStyle.Bold, Color.White,
            OverlayDashes.CentreX(g, gearText, 72, FontStyle.Bold, r.X, r.Width), r.Y + 14, Single.NaN,
            OverlayDashes.Face())
    End Sub

    ' Steering wheel rotated by the steering angle, with an R/L degree readout below it.
    Private Sub DrawSteerBlock(g As Graphics, r As RectangleF, data As TelemetryData, sample As TelemetrySample?, s As Single)
        Caption(g, "STEERING", r.X, r.Y + 2, s, r.Width)
        ' The steering value times SteeringSign is used directly as the rotation in degrees;
        ' without a sample the angle is 0.
        Dim angle As Double = If(sample.HasValue, sample.Value.Steering * data.SteeringSign, 0)
        Dim labelSize As Single = 14 * s
        ' The radius is capped at 27, at half the width minus 12, and at half the height left
        ' after the 30-pixel top space and the readout line. A 96×104 strip block gives min(27,
        ' 42, 27.09) = 27.
        Dim radius As Single = Math.Min(Math.Min(27, (r.Width - 12) / 2), (r.Height - 30 - labelSize * 1.2F) / 2)
        Dim cx As Single = r.X + r.Width / 2
        Dim cy As Single = r.Y + 22 + radius
        ' Saving the state limits the translate and rotate to the wheel; restoring it before the
        ' readout keeps the text upright.
        Dim st As GraphicsState = g.Save()
        g.TranslateTransform(cx, cy)
        g.RotateTransform(CSng(angle))
        Using ring As New Pen(Color.FromArgb(235, 220, 228, 238), 4.5F)
            g.DrawEllipse(ring, -radius, -radius, radius * 2, radius * 2)
            g.DrawLine(ring, -radius, 0, radius, 0)
            g.DrawLine(ring, 0, 0, 0, radius)
        End Using
        Using hub As New SolidBrush(Color.FromArgb(235, 220, 228, 238))
            g.FillEllipse(hub, -6, -6, 12, 12)
        End Using
        Using tick As New Pen(OverlayRenderer.Accent, 4.5F)
            ' The accent tick crosses the ring at its rotated top, showing which way the wheel is
            ' turned.
            g.DrawLine(tick, 0, -radius - 3, 0, -radius + 6)
        End Using
        g.Restore(st)
        ' The degree/direction readout sits just under the ring.
        Dim txt As String = If(angle > 2, "R ", If(angle < -2, "L ", "")) & CInt(Math.Abs(angle)).ToString() & "°"
        OverlayRenderer.Text(g, txt, labelSize, FontStyle.Bold, Color.White,
            OverlayDashes.CentreX(g, txt, labelSize, FontStyle.Bold, r.X, r.Width), cy + radius + 6, Single.NaN,
            OverlayDashes.Face())
    End Sub

    Private Sub DrawLapBlock(g As Graphics, r As RectangleF, data As TelemetryData, t As Double, sample As TelemetrySample?, s As Single)
        ' All five strings start empty, so none is Nothing when drawn.
        Dim kind As String = "", cur As String = "", last As String = "", bestLab As String = "", best As String = ""
        OverlayDashes.LapStrings(data, t, sample.HasValue, kind, cur, last, best, bestLab)
        Caption(g, kind, r.X, r.Y + 2, s)
        OverlayDashes.DrawFitted(g, cur, 46, FontStyle.Bold, Color.White, r.X - 1, r.Y + 14, r.Width)
        ' Last and Best sit on one line, each column's label above its value.
        Dim boxH As Single = 20 * s
        ' The LAST/BEST row is placed so its 12*s label plus the 20*s value fit 2 pixels above the
        ' bottom. In the strip that puts the row about 39.8 above the bottom.
        Dim rowY As Single = r.Bottom - 2 - boxH - 12 * s
        Dim halfW As Single = r.Width / 2
        Caption(g, "LAST", r.X, rowY, s)
        ' LAST is fitted 6 pixels narrower than half the block, leaving a gap before the BEST
        ' column.
        OverlayDashes.DrawFitted(g, last, boxH, FontStyle.Bold, Color.White, r.X, rowY + 12 * s, halfW - 6)
        Caption(g, If(bestLab = "", "BEST", "BEST " & bestLab), r.X + halfW, rowY, s, halfW)   ' label — clipped, never spills into LAST
        OverlayDashes.DrawFitted(g, best, boxH, FontStyle.Bold, OverlayDashes.Purple, r.X + halfW, rowY + 12 * s, halfW)
    End Sub

    Private Sub DrawDeltaBlock(g As Graphics, r As RectangleF, vertical As Boolean, data As TelemetryData, t As Double, sample As TelemetrySample?, s As Single)
        ' Without a sample, delta is Nothing and is passed as such to FormatDelta, DeltaColor and
        ' DrawDeltaBar; the caption is drawn either way.
        Dim delta As Double? = If(sample.HasValue, data.GetDeltaAt(t), CType(Nothing, Double?))
        Caption(g, "DELTA  vs " & data.GetDeltaLabelAt(t), r.X, r.Y + 2, s, r.Width)
        Dim txt As String = OverlayDashes.FormatDelta(delta)
        ' The value text is 40 in the column and 48 in the strip.
        Dim ds As Single = If(vertical, CSng(40), CSng(48))
        OverlayRenderer.Text(g, txt, ds, FontStyle.Bold, OverlayDashes.DeltaColor(delta),
            OverlayDashes.CentreX(g, txt, ds, FontStyle.Bold, r.X, r.Width), r.Y + 15, Single.NaN,
            OverlayDashes.Face())
        ' The delta bar is 12 high and sits 16 above the block bottom.
        OverlayDashes.DrawDeltaBar(g, delta, r.X, r.Bottom - 16, r.Width, 12)
    End Sub

    Private Sub DrawPedalsBlock(g As Graphics, r As RectangleF, data As TelemetryData, sample As TelemetrySample?, s As Single)
        ' Throttle (green) and brake (red) share one block — one caption + % line and bar each.
        Dim pedals As New List(Of (String, Double, Color))
        ' Throttle is divided by 100 and brake is used unscaled; both are then clamped to 0–1 in
        ' the loop below.
        If data.HasThrottle Then pedals.Add(("THROTTLE", If(sample.HasValue, sample.Value.Throttle / 100, CSng(0)), OverlayDashes.Green))
        If data.HasBrake Then pedals.Add(("BRAKE", If(sample.HasValue, sample.Value.Brake, CSng(0)), BrakeRed))
        Dim capS As Single = 15 * s
        ' Each pedal section is the caption height plus 25, which holds the 14-high bar and
        ' spacing.
        Dim section As Single = capS + 25
        ' The sections are centred vertically. In an 88-high column block with both pedals, y
        ' starts at r.Y + (88 - 80) / 2 + 2 = r.Y + 6.
        Dim y As Single = r.Y + (r.Height - pedals.Count * section) / 2 + 2
        For Each ped In pedals
            Dim v As Double = Math.Max(0, Math.Min(1, ped.Item2))
            Caption(g, ped.Item1, r.X, y, s)
            OverlayRenderer.Text(g, If(sample.HasValue, CInt(v * 100) & "%", "--"), 13 * s, FontStyle.Bold, Color.White,
                0, y - 2, r.Right, OverlayDashes.Face())
            Dim bar As New RectangleF(r.X, y + capS, r.Width, 14)
            Using trackBrush As New SolidBrush(Color.FromArgb(70, 120, 140, 160))
                g.FillRectangle(trackBrush, bar)
            End Using
            ' The coloured fill is drawn only for a positive value; its width is the bar width
            ' times v.
            If v > 0 Then
                Using fillBrush As New SolidBrush(ped.Item3)
                    g.FillRectangle(fillBrush, bar.X, bar.Y, CSng(bar.Width * v), bar.Height)
                End Using
            End If
            Using outline As New Pen(Color.FromArgb(150, 170, 190, 210), 1)
                g.DrawRectangle(outline, bar.X, bar.Y, bar.Width, bar.Height)
            End Using
            y += section
        Next
    End Sub

    Private Sub DrawGBlock(g As Graphics, r As RectangleF, vertical As Boolean, data As TelemetryData, t As Double, sample As TelemetrySample?, style As OverlaySettings, s As Single)
        Dim gy As Single = r.Y, gh As Single = r.Height
        If vertical Then
            Caption(g, "G FORCE", r.X, r.Y + 2, s)
            ' Only the column reserves 16 pixels for a caption; the strip G block has none.
            gy += 16 : gh -= 16
        End If
        ' headH is the room for the circle's text line: 1.2 line heights plus 5.
        Dim fs As Single = 13 * s, headH As Single = 5 + fs * 1.2F
        ' The radius is limited by the width minus 6.5 font sizes and by the height left after the
        ' heading. A 212×166 column block gives min(63.75, 62.7) = 62.7.
        Dim radius As Single = Math.Min((r.Width - 6.5F * fs) / 2, (gh - headH - 4) / 2)
        Dim cy As Single = gy + (gh - (2 * radius + headH)) / 2 + radius
        ' FeltForce flips the sign passed to DrawGCircle.
        OverlayRenderer.DrawGCircle(g, data, t, sample, If(style.FeltForce, -1, 1),
            r.X + r.Width / 2, cy, radius, fs)
    End Sub

    ' X0/X1/X2 extras: a single axis fills the block, two or three axes stack as rows.
    ' Each row shows the caption, the value and a small unit.
    Private Sub DrawExtrasBlock(g As Graphics, r As RectangleF, vertical As Boolean, data As TelemetryData, t As Double, sample As TelemetrySample?, style As OverlaySettings, s As Single)
        ' This uses the same count as Blocks, so the rows match the height that was reserved.
        Dim n As Integer = Math.Min(3, data.Extras.Count)
        If n = 1 Then
            ' A single axis is drawn as a full tile under key X0.
            DrawExtraBlock(g, r, vertical, "X0", data, t, sample, style, s)
        Else
            ' Two or three axes share the height in equal rows keyed X0, X1 and X2.
            Dim cellH As Single = r.Height / n
            For i As Integer = 0 To n - 1
                Dim cr As New RectangleF(r.X, r.Y + i * cellH, r.Width, cellH)
                Dim cap As String = "", val As String = "", unit As String = ""
                OverlayDashes.TileContent("X" & i, data, t, sample, style, cap, val, unit)
                Dim unitS As Single = 11 * s
                ' A non-empty unit reserves its width plus 4; an empty unit takes no space.
                Dim unitW As Single = If(unit = "", CSng(0), OverlayRenderer.MeasureText(g, unit, unitS, FontStyle.Regular, OverlayDashes.Face()) + 4)
                If vertical Then
                    ' In the column, the 22-pixel value is centred vertically in its row.
                    Dim vS As Single = 22, vY As Single = cr.Y + (cellH - vS * 1.2F) / 2 + 2
                    If unit <> "" Then OverlayRenderer.Text(g, unit, 11, FontStyle.Regular, SoftWhite, cr.Right - unitW + 4, vY + 9, Single.NaN, OverlayDashes.Face())
                    Dim vw As Single = OverlayRenderer.MeasureText(g, val, vS, FontStyle.Bold, OverlayDashes.Face())
                    ' The value is right-aligned so that it ends just left of the unit.
                    OverlayRenderer.Text(g, val, vS, FontStyle.Bold, Color.White, cr.Right - unitW - vw, vY, Single.NaN, OverlayDashes.Face())
                    ' The caption gets whatever width the value and unit leave, but never less
                    ' than 40.
                    Caption(g, cap, cr.X, cr.Y + (cellH - 12) / 2, s, Math.Max(40, cr.Width - unitW - vw - 10))
                Else
                    Caption(g, cap, cr.X, cr.Y + 1, s, cr.Width)
                    ' In the strip, the value size is at most 30 and shrinks to fit under the
                    ' caption. In a 104-high block, two rows give 30 and three give about 18.9.
                    Dim vY As Single = cr.Y + 1 + 10 * s, vS As Single = Math.Min(30, cellH - 4 - 10 * s)
                    ' DrawFitted returns the drawn width, which places the unit right after the
                    ' value.
                    Dim vw As Single = OverlayDashes.DrawFitted(g, val, vS, FontStyle.Bold, Color.White, cr.X - 1, vY, cr.Width - unitW)
                    ' The unit's top is set at 0.95 of the value size minus the unit size, so the
                    ' two texts sit on roughly the same bottom line.
                    If unit <> "" Then OverlayRenderer.Text(g, unit, unitS, FontStyle.Regular, SoftWhite, cr.X + vw + 4, vY + vS * 0.95F - unitS, Single.NaN, OverlayDashes.Face())
                End If
            Next
        End If
    End Sub

    ' One X extra as a stand-alone tile: caption on top, the fitted bold value below it and the
    ' small unit right after the value.
    Private Sub DrawExtraBlock(g As Graphics, r As RectangleF, vertical As Boolean, key As String, data As TelemetryData, t As Double, sample As TelemetrySample?, style As OverlaySettings, s As Single)
        Dim cap As String = "", val As String = "", unit As String = ""
        OverlayDashes.TileContent(key, data, t, sample, style, cap, val, unit)
        Caption(g, cap, r.X, r.Y + 2, s, r.Width)
        ' A lone extra uses value size 30 at y + 16 in the column and 38 at y + 30 in the strip.
        Dim sz As Single = If(vertical, CSng(30), CSng(38))
        Dim vy As Single = If(vertical, r.Y + 16, r.Y + 30)
        ' A non-empty unit reserves its width plus 6 from the value's fitting width; the unit is
        ' then drawn 4 pixels after the value.
        Dim us As Single = 12 * s, uw As Single = If(unit = "", CSng(0), OverlayRenderer.MeasureText(g, unit, us, FontStyle.Regular, OverlayDashes.Face()) + 6)
        Dim vw As Single = OverlayDashes.DrawFitted(g, val, sz, FontStyle.Bold, Color.White, r.X - 1, vy, r.Width - uw)
        If unit <> "" Then OverlayRenderer.Text(g, unit, us, FontStyle.Regular, SoftWhite, r.X + vw + 4, vy + sz * 0.95F - us, Single.NaN, OverlayDashes.Face())
    End Sub
End Module
