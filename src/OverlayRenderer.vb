Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text

''' <summary>
''' Draws the telemetry overlay: the Clean ("Classic-ring") layout, the text and shape helpers the
''' other layouts share, and the overlay's size and place over the video. OverlayBars and
''' OverlayDashes draw the other layouts.
''' </summary>
Friend Module OverlayRenderer

    ' Amber for live figures, grey-blue for captions.
    Friend ReadOnly Accent As Color = Color.FromArgb(245, 158, 11)
    ''' <summary>
    ''' Friend, as Accent is. It colours every caption in this module: tile labels, the MIN and MAX
    ''' words of the speed range, and the LAP, LAST and BEST labels.
    ''' </summary>
    Friend ReadOnly Caption As Color = Color.FromArgb(150, 165, 180)
    ''' <summary>
    ''' Used for the units beside a speed or an extra value and for the ACC/BRK line under the g
    ''' circle.
    ''' </summary>
    Private ReadOnly SoftWhite As Color = Color.FromArgb(206, 217, 229)
    ''' <summary>
    ''' How far back DrawGCircle reaches for its trail and its peaks: the samples from t minus 5 s
    ''' up to t.
    ''' </summary>
    Private Const PeakSeconds As Double = 5
    ' The g circle's rim is 2 g, its inner ring 1 g.
    Private Const GScale As Double = 2
    ''' <summary>
    ''' RenderToBitmap draws this along the bottom whenever the trial limit is reached, in place of
    ''' any other notice.
    ''' </summary>
    Private Const TrialNotice As String = "Trial limit: 4 minutes"

#Region "Text and shapes"

    ' Typographic layout so the measured width is the drawn width; trailing spaces count.
    Private Function TextFormat() As StringFormat
        Dim f As New StringFormat(StringFormat.GenericTypographic)
        ' Without MeasureTrailingSpaces a part such as "MIN " would measure without its space, so
        ' the parts DrawSpeedRange lays end to end would run together.
        f.FormatFlags = f.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
        Return f
    End Function

    ''' <summary>Draws text at a pixel size with its top at y: left-aligned at x, or right-aligned to
    ''' end at rightEdge when that is not NaN. Returns the drawn width.</summary>
    Friend Function Text(g As Graphics, value As String, px As Single, weight As FontStyle, color As Color,
                         x As Single, y As Single, rightEdge As Single, face As String) As Single
        ' Empty text gives width 0 before any font is made, so a caller that advances x by the
        ' returned width stays where it was.
        If String.IsNullOrEmpty(value) Then Return 0
        ' The size is held at 1 px or more because a Font can't be made at zero or a negative
        ' size, which a scaled-down size could otherwise reach.
        Using f As New Font(face, Math.Max(1, px), weight, GraphicsUnit.Pixel), fmt = TextFormat(), b As New SolidBrush(color)
            ' The width is measured with the same font and format that draw it, so right alignment
            ' is exact. For example, rightEdge 200 and w 40 start the text at 160, and x is
            ' ignored.
            Dim w As Single = g.MeasureString(value, f, PointF.Empty, fmt).Width
            g.DrawString(value, f, b, If(Single.IsNaN(rightEdge), x, rightEdge - w), y, fmt)
            Return w
        End Using
    End Function

    ''' <summary>
    ''' Uses the same font and format as Text, so a width found here matches what Text will draw.
    ''' The ring's speed fitting and DrawSpeedRange's scaling rely on that.
    ''' </summary>
    Friend Function MeasureText(g As Graphics, value As String, px As Single, weight As FontStyle, face As String) As Single
        If String.IsNullOrEmpty(value) Then Return 0
        Using f As New Font(face, Math.Max(1, px), weight, GraphicsUnit.Pixel), fmt = TextFormat()
            Return g.MeasureString(value, f, PointF.Empty, fmt).Width
        End Using
    End Function

    Friend Function RoundedRect(r As RectangleF, radius As Single) As GraphicsPath
        ' The corner diameter is twice the radius, capped at the shorter side so opposite arcs
        ' can't overlap, and kept above 0.1 so no arc has zero size. For example, radius 6 on a 30
        ' x 20 rectangle gives d 12, while radius 15 gives d 20 and fully round ends.
        Dim d As Single = Math.Max(0.1F, Math.Min(radius * 2, Math.Min(r.Width, r.Height)))
        Dim p As New GraphicsPath()
        ' Four quarter arcs clockwise from the top-left. The path joins them with straight edges,
        ' and CloseFigure adds the left side. The caller owns the path and must dispose it.
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

    ' A faint captioned tile, as the dash layouts draw theirs.
    Private Sub Tile(g As Graphics, r As RectangleF, label As String)
        ' Fill is white at alpha 16, so the video shows through, with a 1 px grey-blue edge.
        Using p = RoundedRect(r, 6), fill As New SolidBrush(Color.FromArgb(16, 255, 255, 255)), edge As New Pen(Color.FromArgb(90, 110, 125, 145), 1)
            g.FillPath(fill, p)
            g.DrawPath(edge, p)
        End Using
        ' The caption is 10 px bold, inset 8 px from the left and 5 px from the top. Callers put
        ' their content from about 18 to 22 px below the tile's top so it clears this.
        Text(g, label, 10, FontStyle.Bold, Caption, r.X + 8, r.Y + 5, Single.NaN, OverlayDashes.Face())
    End Sub

#End Region

#Region "Shared gauges"

    ''' <summary>The lap outline fitted into r, with the current position; nothing without a map.</summary>
    Friend Sub DrawMap(g As Graphics, data As TelemetryData, sample As TelemetrySample?, r As RectangleF)
        ' Both coordinate arrays are needed. If their lengths differ, only the shorter count of
        ' points is used.
        If data Is Nothing OrElse data.MapLat Is Nothing OrElse data.MapLon Is Nothing Then Return
        Dim n As Integer = Math.Min(data.MapLat.Length, data.MapLon.Length)
        ' At least two points are needed, because DrawLines can't draw a single point.
        If n < 2 Then Return
        Dim lat = data.MapLat.Take(n).ToArray(), lon = data.MapLon.Take(n).ToArray()
        Dim minLat = lat.Min(), maxLat = lat.Max(), minLon = lon.Min()
        ' A degree of longitude shrinks with the cosine of the latitude.
        Dim k As Double = Math.Cos((minLat + maxLat) / 2 * Math.PI / 180)
        ' Each span is at least 1e-9, so a track with every point at one latitude or one longitude
        ' doesn't divide by zero when s is worked out.
        Dim spanX As Double = Math.Max(1.0E-9, (lon.Max() - minLon) * k), spanY As Double = Math.Max(1.0E-9, maxLat - minLat)
        ' One scale serves both axes, keeping the track's shape, and the tighter axis decides it.
        ' For example, r of 200 x 100 with spanX 0.004 and spanY 0.001 gives s = min(50000,
        ' 100000) = 50000, drawing 200 x 50 with 25 px left above and below.
        Dim s As Double = Math.Min(r.Width / spanX, r.Height / spanY)
        Dim ox As Double = r.X + (r.Width - spanX * s) / 2, oy As Double = r.Y + (r.Height - spanY * s) / 2
        ' Latitude is flipped so that maxLat lands on the top edge (oy) and north is up.
        Dim toPoint = Function(la As Double, lo As Double) New PointF(CSng(ox + (lo - minLon) * k * s), CSng(oy + (maxLat - la) * s))
        Dim pts(n - 1) As PointF
        For i As Integer = 0 To n - 1
            pts(i) = toPoint(lat(i), lon(i))
        Next
        ' Round joins keep sharp hairpins from showing spikes.
        Using track As New Pen(Color.FromArgb(220, 220, 228, 238), 2.5F) With {.LineJoin = LineJoin.Round}
            g.DrawLines(track, pts)
        End Using
        ' Readings within 0.001 of zero are "no fix", as everywhere else in the program.
        If sample.HasValue AndAlso Math.Abs(sample.Value.Lat) > 0.001 AndAlso Math.Abs(sample.Value.Lon) > 0.001 Then
            ' The dot is 10 px across, centred on the position, with a black rim so it shows
            ' against the light track.
            Dim p = toPoint(sample.Value.Lat, sample.Value.Lon)
            Using dot As New SolidBrush(Accent), rim As New Pen(Color.Black, 1.5F)
                g.FillEllipse(dot, p.X - 5, p.Y - 5, 10, 10)
                g.DrawEllipse(rim, p.X - 5, p.Y - 5, 10, 10)
            End Using
        End If
    End Sub

    ''' <summary>The g circle: the current g as a dot (sign -1 shows the felt force), the last five
    ''' seconds as a trail, the lateral peaks beside it and the longitudinal peaks under it.</summary>
    Friend Sub DrawGCircle(g As Graphics, data As TelemetryData, t As Double, sample As TelemetrySample?, sign As Double,
                           cx As Single, cy As Single, radius As Single, fontPx As Single)
        ' A radius of zero or less, such as DrawClean can work out for a very small tile, draws
        ' nothing at all.
        If radius <= 0 Then Return
        ' The rim is the 2 g circle and the half-radius ring is 1 g, crossed by the two axes.
        Using rim As New Pen(Color.FromArgb(150, 170, 190, 210), 1.5F), thin As New Pen(OverlayDashes.LineColor, 1)
            g.DrawEllipse(rim, cx - radius, cy - radius, 2 * radius, 2 * radius)
            g.DrawEllipse(thin, cx - radius / 2, cy - radius / 2, radius, radius)
            g.DrawLine(thin, cx - radius, cy, cx + radius, cy)
            g.DrawLine(thin, cx, cy - radius, cx, cy + radius)
        End Using
        ' The empty frame is still drawn without data. The trail needs a positive sample period
        ' because times are divided by it to find sample indices.
        If data Is Nothing OrElse Not sample.HasValue OrElse data.SamplePeriodSeconds <= 0 Then Return
        ' Right is +x and forward (accelerating) is up; a reading past 2 g sits on the rim.
        Dim toPoint = Function(s As TelemetrySample)
                          ' For example, LatG 1.5 with sign 1 gives x 0.75, three quarters of the
                          ' radius to the right. m scales any point beyond 2 g back onto the rim:
                          ' x 1.2 and y 0.9 give m 1.5, so the point lands at (0.8, 0.6).
                          Dim x = s.LatG * sign / GScale, y = s.LonGacc * sign / GScale
                          Dim m = Math.Max(1, Math.Sqrt(x * x + y * y))
                          Return New PointF(CSng(cx + x / m * radius), CSng(cy - y / m * radius))
                      End Function
        ' The peaks start at 0, so a side with no reading in the window shows 0.00.
        Dim pl, pr, acc, brk As Double
        ' Sample i stands for time i times the period. For example, a period of 0.04 with t at 12
        ' gives first CInt(7 / 0.04) = 175 and last 300. Near the start, first is held at 0.
        Dim first = Math.Max(0, CInt((t - PeakSeconds) / data.SamplePeriodSeconds))
        ' last is clamped to the final sample, so a t past the end of the data can't index beyond
        ' the array.
        Dim last = Math.Min(data.Samples.Length - 1, CInt(t / data.SamplePeriodSeconds))
        Using trail As New SolidBrush(Color.FromArgb(60, Accent))
            For i As Integer = first To last
                Dim s = data.Samples(i)
                ' The lateral peaks follow sign, so felt force swaps left and right. The
                ' longitudinal peaks use LonGacc as it is.
                pl = Math.Max(pl, -s.LatG * sign) : pr = Math.Max(pr, s.LatG * sign)
                acc = Math.Max(acc, s.LonGacc) : brk = Math.Max(brk, -s.LonGacc)
                Dim p = toPoint(s)
                g.FillEllipse(trail, p.X - 2, p.Y - 2, 4, 4)
            Next
        End Using
        ' The current-g dot is 12% of the radius, but never under 3 px.
        Dim d = toPoint(sample.Value), dr = Math.Max(3, radius * 0.12F)
        Using dot As New SolidBrush(Accent)
            g.FillEllipse(dot, d.X - dr, d.Y - dr, 2 * dr, 2 * dr)
        End Using
        ' ty puts the top of the peak figures 0.6 of a font size above the centre line, so they
        ' sit roughly level with the horizontal axis.
        Dim face = OverlayDashes.Face(), ty = cy - fontPx * 0.6F
        ' The left peak is right-aligned to end 4 px outside the rim. The x of 0 is ignored
        ' because rightEdge is set.
        Text(g, pl.ToString("0.00"), fontPx, FontStyle.Bold, Color.White, 0, ty, cx - radius - 4, face)
        Text(g, pr.ToString("0.00"), fontPx, FontStyle.Bold, Color.White, cx + radius + 4, ty, Single.NaN, face)
        Dim below = $"ACC {acc:0.00}  BRK {brk:0.00}"
        ' The line is placed by OverlayDashes.CentreX over a 200 px span centred on cx, 5 px below
        ' the rim.
        Text(g, below, fontPx, FontStyle.Bold, SoftWhite, OverlayDashes.CentreX(g, below, fontPx, FontStyle.Bold, cx - 100, 200), cy + radius + 5, Single.NaN, face)
    End Sub

    ''' <summary>The last corner's minimum and the last straight's maximum speed, placed at x by align
    ''' (Far: ending there, Center: centred on it). A maxWidth above 0 shrinks it to fit; captionPx 0
    ''' draws the captions at px.</summary>
    Friend Sub DrawSpeedRange(g As Graphics, data As TelemetryData, t As Double, useMph As Boolean, x As Single, y As Single,
                              px As Single, face As String, maxWidth As Single, captionPx As Single, align As StringAlignment)
        ' Nothing is drawn when SpeedExtremes has nothing for this data.
        Dim ex = SpeedExtremes.ForData(data)
        If ex Is Nothing Then Return
        Dim lo As Double?, hi As Double?
        ' lo and hi are filled for time t. Either may be empty, and an empty one shows as "--".
        ex.At(t, lo, hi)
        ' The figures are multiplied by 0.621371 for mph, so a stored 100 shows as 62. Otherwise
        ' they are shown as stored.
        Dim f As Double = If(useMph, 0.621371, 1.0)
        ' Item2 marks a figure (bold, px, white) as against a caption (regular, the caption size,
        ' Caption colour).
        Dim parts = {("MIN ", False), (If(lo.HasValue, (lo.Value * f).ToString("0"), "--"), True),
                     ("   MAX ", False), (If(hi.HasValue, (hi.Value * f).ToString("0"), "--"), True)}
        Dim cap As Single = If(captionPx > 0, captionPx, px)
        ' measure(k) is the total width of all four parts with every size multiplied by k.
        Dim measure = Function(k As Single) parts.Sum(Function(p) MeasureText(g, p.Item1, If(p.Item2, px, cap) * k, If(p.Item2, FontStyle.Bold, FontStyle.Regular), face))
        Dim scale As Single = 1, w = measure(1)
        ' Too wide is shrunk uniformly, then measured again so w is the width actually drawn. For
        ' example, 240 against a maxWidth of 200 gives a scale of about 0.833.
        If maxWidth > 0 AndAlso w > maxWidth Then scale = maxWidth / w : w = measure(scale)
        ' Far ends the text at x, Center centres it on x, and any other alignment starts it at x.
        Dim cx As Single = If(align = StringAlignment.Far, x - w, If(align = StringAlignment.Center, x - w / 2, x))
        For Each p In parts
            ' Captions are pushed down by the size difference times 0.8. For example, px 15 and a
            ' caption size of 10 at scale 1 move each caption 4 px lower.
            Dim size = If(p.Item2, px, cap) * scale
            ' Captions sit on the figures' baseline.
            cx += Text(g, p.Item1, size, If(p.Item2, FontStyle.Bold, FontStyle.Regular), If(p.Item2, Color.White, Caption),
                       cx, y + (px - If(p.Item2, px, cap)) * scale * 0.8F, Single.NaN, face)
        Next
    End Sub

#End Region

#Region "Formatting and options"

    ''' <summary>A lap time as m:ss.ff, e.g. 65.432 s gives "1:05.43".</summary>
    Friend Function FormatLapTime(seconds As Double) As String
        ' Rounding to centiseconds comes first, so 59.996 s gives "1:00.00" and not "0:60.00".
        Dim cs = CLng(Math.Round(seconds * 100))
        Return $"{cs \ 6000}:{(cs Mod 6000) \ 100:00}.{cs Mod 100:00}"
    End Function

    ''' <summary>An extra channel's value: fewer decimals as the magnitude grows.</summary>
    Friend Function FormatExtraValue(v As Double) As String
        ' For example, 123.4 gives "123", 12.34 gives "12.3" and -3.456 gives "-3.46". The
        ' magnitude is used, so negatives follow the same steps.
        Dim m = Math.Abs(v)
        Return v.ToString(If(m >= 100, "0", If(m >= 10, "0.0", "0.00")))
    End Function

    Friend Function WantsPedals(data As TelemetryData, style As OverlaySettings) As Boolean
        ' At least one pedal channel must exist for the option to have any effect.
        Return style.ShowPedals AndAlso data IsNot Nothing AndAlso (data.HasThrottle OrElse data.HasBrake)
    End Function

    Friend Function WantsExtras(data As TelemetryData, style As OverlaySettings) As Boolean
        Return style.ShowExtras AndAlso data IsNot Nothing AndAlso data.Extras IsNot Nothing AndAlso data.Extras.Count > 0
    End Function

#End Region

#Region "Size and place over the video"

    ' The size each layout is drawn at before it is scaled to the window; it sets the aspect.
    Private Function NaturalSize(style As OverlaySettings, data As TelemetryData) As Size
        ' Case Else covers the Clean layout and any layout value not listed.
        Select Case style.Layout
            Case OverlayLayout.Strip : Return OverlayBars.StripSize(style, data)
            Case OverlayLayout.Column : Return OverlayBars.ColumnSize(style, data)
            Case OverlayLayout.MyChron5 : Return OverlayDashes.MyChronSize(style, data)
            Case OverlayLayout.Motec : Return OverlayDashes.MotecSize(style, data)
            Case Else : Return CleanSize(style, data)
        End Select
    End Function

    ' The overlay's size at a size percentage: of the video's width, or its height for Column.
    Private Function SizeAt(percent As Double, videoW As Integer, videoH As Integer, style As OverlaySettings, data As TelemetryData) As Size
        ' Only the natural size's proportions matter here; the percentage sets the scale.
        Dim n = NaturalSize(style, data)
        ' For example, a 1920 x 1080 video at 25% with a natural size of 480 x 400 gives 480 x
        ' 400. A height-sized layout at 50% is 540 tall, with its width taken from the natural
        ' aspect.
        If OverlaySettings.SizedByHeight(style.Layout) Then
            Dim h = videoH * percent / 100
            Return New Size(CInt(h * n.Width / n.Height), CInt(h))
        End If
        Dim w = videoW * percent / 100
        Return New Size(CInt(w), CInt(w * n.Height / n.Width))
    End Function

    ''' <summary>The overlay widths the layout's size limits allow over this video.</summary>
    Friend Sub WidthLimits(videoW As Integer, videoH As Integer, style As OverlaySettings, data As TelemetryData,
                           ByRef minW As Integer, ByRef maxW As Integer)
        Dim lo As Integer, hi As Integer
        ' The limits are percentages. Turning them into widths through SizeAt makes height-sized
        ' layouts follow their aspect ratio.
        OverlaySettings.SizeLimits(style.Layout, lo, hi)
        minW = SizeAt(lo, videoW, videoH, style, data).Width
        maxW = SizeAt(hi, videoW, videoH, style, data).Width
    End Sub

    ''' <summary>The overlay's rectangle relative to the video area: sized by the layout's size
    ''' percentage, placed by the anchor, or for Custom with its top-left at the given fractions.</summary>
    Friend Function ResolveBounds(videoW As Integer, videoH As Integer, style As OverlaySettings, customX As Double?,
                                  customY As Double?, data As TelemetryData) As Rectangle
        ' The size comes from the percentage stored for this layout.
        Dim sz = SizeAt(style.GetLayoutSize(style.Layout), videoW, videoH, style, data)
        If style.Anchor = OverlayAnchor.Custom AndAlso customX.HasValue AndAlso customY.HasValue Then
            ' A custom position isn't clamped to the video. Custom without both fractions falls
            ' through to the anchor code, where no case matches, so it lands bottom-right.
            Return New Rectangle(New Point(CInt(customX.Value * videoW), CInt(customY.Value * videoH)), sz)
        End If
        ' The margin is 2% of the video height, e.g. 21 px on a 1080-line video, and is used on
        ' both axes.
        Dim margin = CInt(videoH * 0.02)
        ' The defaults are bottom-right. The anchor cases below override x and then y.
        Dim x = videoW - sz.Width - margin, y = videoH - sz.Height - margin
        Select Case style.Anchor
            Case OverlayAnchor.TopLeft, OverlayAnchor.BottomLeft : x = margin
            Case OverlayAnchor.TopCenter, OverlayAnchor.BottomCenter : x = (videoW - sz.Width) \ 2
        End Select
        If style.Anchor = OverlayAnchor.TopLeft OrElse style.Anchor = OverlayAnchor.TopCenter OrElse style.Anchor = OverlayAnchor.TopRight Then y = margin
        ' A full-width overlay keeps inside the video rather than keeping its margin.
        Return New Rectangle(Math.Max(0, Math.Min(x, videoW - sz.Width)), Math.Max(0, Math.Min(y, videoH - sz.Height)), sz.Width, sz.Height)
    End Function

    ''' <summary>The size percentage that gives these bounds (the inverse of ResolveBounds' sizing).</summary>
    Friend Function SizePercentFor(bounds As Rectangle, videoW As Integer, videoH As Integer, style As OverlaySettings) As Double
        ' This inverts only the size. Because SizeAt rounds with CInt, a round trip can differ
        ' slightly from the stored percentage.
        If OverlaySettings.SizedByHeight(style.Layout) Then Return bounds.Height * 100.0 / videoH
        Return bounds.Width * 100.0 / videoW
    End Function

#End Region

#Region "Rendering"

    ''' <summary>The overlay at time t as a transparent w x h bitmap, with a notice or the trial-limit
    ''' marker along its bottom.</summary>
    Friend Function RenderToBitmap(w As Integer, h As Integer, data As TelemetryData, t As Double, style As OverlaySettings,
                                   notice As String, trialLimitReached As Boolean) As Bitmap
        ' The bitmap is at least 1 x 1, since a Bitmap can't have zero size. It is ARGB cleared to
        ' transparent so it can be laid over the video.
        Dim bmp As New Bitmap(Math.Max(1, w), Math.Max(1, h), PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.AntiAlias
            ' Drawn at the layout's natural size, scaled to fit and centred.
            Dim canvas = NaturalSize(style, data)
            ' The scale is uniform and the result is centred. For example, a 960 x 400 bitmap with
            ' a 480 x 300 canvas gives s = min(2, 1.333) = 1.333, drawn 640 x 400 with 160 px left
            ' on each side.
            Dim s = CSng(Math.Min(bmp.Width / canvas.Width, bmp.Height / canvas.Height))
            g.TranslateTransform((bmp.Width - canvas.Width * s) / 2, (bmp.Height - canvas.Height * s) / 2)
            g.ScaleTransform(s, s)
            ' With no data the sample is Nothing, and each layout draws its empty state.
            Dim sample As TelemetrySample? = If(data Is Nothing, Nothing, data.GetSampleAt(t))
            Select Case style.Layout
                Case OverlayLayout.Strip : OverlayBars.DrawStrip(g, canvas, data, t, sample, style)
                Case OverlayLayout.Column : OverlayBars.DrawColumn(g, canvas, data, t, sample, style)
                Case OverlayLayout.MyChron5 : OverlayDashes.DrawMyChron(g, canvas, data, t, sample, style)
                Case OverlayLayout.Motec : OverlayDashes.DrawMotec(g, canvas, data, t, sample, style)
                Case Else : DrawClean(g, canvas, data, t, sample, style)
            End Select
            ' The reset lets the notice be drawn at the bitmap's own pixel size, unaffected by the
            ' layout's scale.
            g.ResetTransform()
            If trialLimitReached Then
                OverlayBars.DrawNotice(g, bmp.Size, TrialNotice)
            ElseIf Not String.IsNullOrEmpty(notice) Then
                OverlayBars.DrawNotice(g, bmp.Size, notice)
            End If
        End Using
        Return bmp
    End Function

    ' The Clean layout: a segmented RPM ring round the speed and gear; lap, delta and pedals beside
    ' it; a row of gauges (g circle, map, steering) and a row of extras below.
    Private Const CleanWidth As Integer = 480
    ''' <summary>
    ''' The minimum height of the section above the gauges. It fits the ring centred at (116, 112)
    ''' with radius 92 and a 12 px pen, plus the speed range under it.
    ''' </summary>
    Private Const RingArea As Integer = 232
    ''' <summary>
    ''' Each tile is 8 px shorter than its row, leaving the gap between rows. The same holds for
    ''' ExtrasRow.
    ''' </summary>
    Private Const GaugeRow As Integer = 150
    Private Const ExtrasRow As Integer = 56

    ''' <summary>
    ''' The blocks beside the ring, each with its height. Pedals take 32 px per pedal present.
    ''' </summary>
    Private Function CleanSide(style As OverlaySettings, data As TelemetryData) As List(Of (String, Single))
        Dim b As New List(Of (String, Single))
        If style.ShowLaps Then b.Add(("LAP", 92))
        If OverlayDashes.HasDelta(style, data) Then b.Add(("DELTA", 50))
        ' A block's height here must match how much DrawClean draws for it, since both CleanTop
        ' and DrawClean step y by these heights.
        If WantsPedals(data, style) Then b.Add(("PEDALS", If(data.HasThrottle AndAlso data.HasBrake, 64, 32)))
        Return b
    End Function

    Private Function CleanGauges(style As OverlaySettings, data As TelemetryData) As List(Of String)
        Dim b As New List(Of String)
        If style.ShowGCircle Then b.Add("G")
        ' The map tile appears only with at least two latitude points.
        If style.ShowMap AndAlso data IsNot Nothing AndAlso data.MapLat IsNot Nothing AndAlso data.MapLat.Length >= 2 Then b.Add("MAP")
        If style.ShowSteering AndAlso data IsNot Nothing AndAlso data.HasSteering Then b.Add("STEER")
        Return b
    End Function

    Private Function CleanTop(style As OverlaySettings, data As TelemetryData) As Integer
        ' Each block adds its height plus an 8 px gap after a 14 px top margin. For example, lap,
        ' delta and both pedals give 14 + 100 + 58 + 72 = 244, which beats 232.
        Return Math.Max(RingArea, CInt(14 + CleanSide(style, data).Sum(Function(b) b.Item2 + 8)))
    End Function

    Private Function CleanSize(style As OverlaySettings, data As TelemetryData) As Size
        ' For example, a top of 232 with gauges and extras gives 232 + 150 + 56 + 6 = 444 px.
        Return New Size(CleanWidth, CleanTop(style, data) + If(CleanGauges(style, data).Count > 0, GaugeRow, 0) +
                        If(WantsExtras(data, style), ExtrasRow, 0) + 6)
    End Function

    Private Sub DrawClean(g As Graphics, canvas As Size, data As TelemetryData, t As Double, sample As TelemetrySample?, style As OverlaySettings)
        OverlayDashes.DrawDashPanel(g, canvas, style, Color.FromArgb(70, 85, 105))
        Dim face = OverlayDashes.Face()
        ' The ring spans x 24 to 208, leaving the side column to start at x 236.
        DrawRing(g, 116, 112, 92, data, t, sample, style)

        ' --- beside the ring: lap, delta, pedals ---
        Dim x As Single = 236, w As Single = canvas.Width - 14 - x, y As Single = 14
        ' y moves on by each block's height plus 8, the same sum CleanTop makes, so the gauge row
        ' starts just below the last block.
        For Each b In CleanSide(style, data)
            Select Case b.Item1
                Case "LAP"
                    Dim kind As String = "", cur As String = "", last As String = "", best As String = "", bestLab As String = ""
                    ' LapStrings fills all five strings by reference. An empty bestLab leaves the
                    ' plain "BEST" caption.
                    OverlayDashes.LapStrings(data, t, sample.HasValue, kind, cur, last, best, bestLab)
                    Text(g, kind, 10, FontStyle.Bold, Caption, x, y, Single.NaN, face)
                    ' The lap figure is drawn with the column width w passed as its limit. LAST
                    ' and BEST share the width below it, each taking half.
                    OverlayDashes.DrawFitted(g, cur, 40, FontStyle.Bold, Color.White, x - 1, y + 12, w)
                    Text(g, "LAST", 10, FontStyle.Bold, Caption, x, y + 62, Single.NaN, face)
                    OverlayDashes.DrawFitted(g, last, 18, FontStyle.Bold, Color.White, x, y + 74, w / 2 - 6)
                    Text(g, If(bestLab = "", "BEST", "BEST " & bestLab), 10, FontStyle.Bold, Caption, x + w / 2, y + 62, Single.NaN, face)
                    OverlayDashes.DrawFitted(g, best, 18, FontStyle.Bold, OverlayDashes.Purple, x + w / 2, y + 74, w / 2)
                Case "DELTA"
                    ' The delta is only looked up when there is a sample. Otherwise d is Nothing
                    ' for FormatDelta and DeltaColor.
                    Dim d As Double? = If(sample.HasValue, data.GetDeltaAt(t), Nothing)
                    Text(g, "DELTA  vs " & data.GetDeltaLabelAt(t), 10, FontStyle.Bold, Caption, x, y, Single.NaN, face)
                    OverlayDashes.DrawFitted(g, OverlayDashes.FormatDelta(d), 30, FontStyle.Bold, OverlayDashes.DeltaColor(d), x - 1, y + 12, 100)
                    OverlayDashes.DrawDeltaBar(g, d, x + 108, y + 26, w - 108, 12)
                Case Else
                    Dim py = y
                    ' Throttle is divided by 100 here and Brake is used as it is. Both are then
                    ' clamped to a 0 to 1 fraction on the next line.
                    For Each p In {("THROTTLE", data.HasThrottle, If(sample.HasValue, sample.Value.Throttle / 100, 0), OverlayDashes.Green),
                                   ("BRAKE", data.HasBrake, If(sample.HasValue, sample.Value.Brake, 0), Color.FromArgb(235, 55, 55))}
                        ' A missing channel is skipped, which is why a single pedal takes 32 px in
                        ' CleanSide.
                        If Not p.Item2 Then Continue For
                        Dim v = Math.Max(0, Math.Min(1, p.Item3))
                        Text(g, p.Item1, 10, FontStyle.Bold, Caption, x, py, Single.NaN, face)
                        ' The percentage is right-aligned to the column's right edge, x + w.
                        Text(g, If(sample.HasValue, CInt(v * 100) & "%", "--"), 12, FontStyle.Bold, Color.White, 0, py - 1, x + w, face)
                        Using track As New SolidBrush(Color.FromArgb(70, 120, 140, 160)), fill As New SolidBrush(p.Item4)
                            g.FillRectangle(track, x, py + 15, w, 10)
                            ' For example, w 230 and v 0.4 fill 92 px of the track.
                            g.FillRectangle(fill, x, py + 15, CSng(w * v), 10)
                        End Using
                        py += 32
                    Next
            End Select
            y += b.Item2 + 8
        Next

        ' --- the gauge row ---
        y = CleanTop(style, data)
        Dim gauges = CleanGauges(style, data)
        If gauges.Count > 0 Then
            ' The tiles share the width inside 14 px margins, with 8 px gaps. For example, three
            ' tiles on 480 are (480 - 28 - 16) / 3 ≈ 145.3 px wide.
            Dim cw = (canvas.Width - 28 - 8 * (gauges.Count - 1)) / CSng(gauges.Count)
            For i As Integer = 0 To gauges.Count - 1
                Dim r As New RectangleF(14 + i * (cw + 8), y, cw, GaugeRow - 8)
                Select Case gauges(i)
                    Case "G"
                        Tile(g, r, "G FORCE")
                        Const fs As Single = 11
                        ' The width leaves 6.5 font sizes for the peak figures either side, and
                        ' the height leaves 24 px for the caption, the ACC/BRK line and 4 px. For
                        ' a 145.3 x 142 tile that gives min(36.9, 47.9) = 36.9.
                        Dim radius = Math.Min((r.Width - 6.5F * fs) / 2, (r.Height - 24 - (5 + fs * 1.2F) - 4) / 2)
                        ' The circle's centre is 22 px below the tile top plus one radius, so its
                        ' top clears the caption.
                        DrawGCircle(g, data, t, sample, If(style.FeltForce, -1, 1), r.X + r.Width / 2, r.Y + 22 + radius, radius, fs)
                    Case "MAP"
                        Tile(g, r, "TRACK")
                        DrawMap(g, data, sample, New RectangleF(r.X + 8, r.Y + 22, r.Width - 16, r.Height - 30))
                    Case Else
                        Tile(g, r, "STEERING")
                        DrawWheel(g, r, data, sample, face)
                End Select
            Next
            y += GaugeRow
        End If

        ' --- the extras row ---
        If WantsExtras(data, style) Then
            ' At most three extras are shown, keyed "X0" to "X2" for TileContent.
            Dim n = Math.Min(3, data.Extras.Count)
            Dim tw = (canvas.Width - 28 - 8 * (n - 1)) / CSng(n)
            For i As Integer = 0 To n - 1
                Dim r As New RectangleF(14 + i * (tw + 8), y, tw, ExtrasRow - 8)
                Dim name As String = "", value As String = "", units As String = ""
                OverlayDashes.TileContent("X" & i, data, t, sample, style, name, value, units)
                Tile(g, r, name)
                ' 30 px is kept back for the units when there are any, and the units start 4 px
                ' past vw.
                Dim vw = OverlayDashes.DrawFitted(g, value, 22, FontStyle.Bold, Color.White, r.X + 8, r.Y + 18, r.Width - 16 - If(units = "", 0, 30))
                Text(g, units, 11, FontStyle.Regular, SoftWhite, r.X + 12 + vw, r.Y + 28, Single.NaN, face)
            Next
        End If
    End Sub

    ' The segmented RPM ring (270 degrees, open at the bottom) with the speed inside, the gear in
    ' the opening and the speed range under it.
    Private Sub DrawRing(g As Graphics, cx As Single, cy As Single, radius As Single, data As TelemetryData, t As Double,
                         sample As TelemetrySample?, style As OverlaySettings)
        Dim face = OverlayDashes.Face()
        Dim rpm = If(sample.HasValue, sample.Value.RPM, 0), top = OverlayDashes.RpmTop(data)
        Const segments As Integer = 36
        ' Lit and coloured as OverlayDashes.DrawRpmBar does its strip.
        Dim lit = CInt(Math.Min(1.0, rpm / top) * segments), redline = rpm > 0.94 * top
        Using p As New Pen(Color.White, 12)
            For i As Integer = 0 To segments - 1
                ' Segments 0 to 22 are green, 23 to 29 amber and 30 to 35 red, by their upper
                ' end's share of the ring.
                Dim pos = (i + 1) / segments
                Dim c = If(pos < 0.66, Color.FromArgb(60, 200, 110), If(pos < 0.84, Color.FromArgb(245, 180, 40), Color.FromArgb(235, 70, 60)))
                If redline AndAlso i < lit Then c = Color.FromArgb(235, 70, 60)
                ' Unlit segments keep their colour at alpha 55, so the full scale still shows.
                p.Color = If(i >= lit, Color.FromArgb(55, c), c)
                ' Each 7.5° step draws a 6° arc, leaving 1.5° gaps. The 36 steps cover 270°, from
                ' 135° (lower left, since angles run clockwise from the right) to 45° (lower
                ' right).
                g.DrawArc(p, cx - radius, cy - radius, 2 * radius, 2 * radius, 135 + i * 7.5F, 6)
            Next
        End Using
        Dim speed = OverlayDashes.SpeedText(sample, style.UseMph)
        Dim px As Single = 60
        ' The speed shrinks 2 px at a time from 60 until it fits 1.45 radii, stopping at 20 px
        ' even if it is still too wide.
        Do While px > 20 AndAlso MeasureText(g, speed, px, FontStyle.Bold, face) > radius * 1.45F
            px -= 2
        Loop
        Text(g, speed, px, FontStyle.Bold, Color.White, OverlayDashes.CentreX(g, speed, px, FontStyle.Bold, cx - radius, 2 * radius), cy - 50, Single.NaN, face)
        Dim units = If(style.UseMph, "mph", "km/h")
        Text(g, units, 13, FontStyle.Regular, SoftWhite, OverlayDashes.CentreX(g, units, 13, FontStyle.Regular, cx - radius, 2 * radius), cy + 14, Single.NaN, face)
        Dim rpmText = If(sample.HasValue, rpm.ToString("N0") & " rpm", "---- rpm")
        Text(g, rpmText, 15, FontStyle.Bold, Accent, OverlayDashes.CentreX(g, rpmText, 15, FontStyle.Bold, cx - radius, 2 * radius), cy + 32, Single.NaN, face)
        If style.ShowGear AndAlso data IsNot Nothing AndAlso data.HasGear Then
            Dim gear = OverlayDashes.GearText(sample)
            Text(g, gear, 34, FontStyle.Bold, Color.White, OverlayDashes.CentreX(g, gear, 34, FontStyle.Bold, cx - radius, 2 * radius), cy + 54, Single.NaN, face)
        End If
        If style.ShowMinMax AndAlso sample.HasValue Then
            ' The range is centred under the ring, shrunk to fit 2 × 92 + 16 = 200 px, with 10 px
            ' captions.
            DrawSpeedRange(g, data, t, style.UseMph, cx, cy + radius + 6, 15, face, 2 * radius + 16, 10, StringAlignment.Center)
        End If
    End Sub

    ' The steering wheel turned by the steering angle, with an R/L degree readout under it.
    Private Sub DrawWheel(g As Graphics, r As RectangleF, data As TelemetryData, sample As TelemetrySample?, face As String)
        ' SteeringSign sets the direction of the turn for this data. With no sample the wheel sits
        ' straight.
        Dim angle = If(sample.HasValue, sample.Value.Steering * data.SteeringSign, 0)
        ' The wheel fits the tile's width less 20 px and its height less 60 px. cy leaves 26 px
        ' for the caption above it.
        Dim radius = Math.Min(r.Width - 20, r.Height - 60) / 2, cx = r.X + r.Width / 2, cy = r.Y + 26 + radius
        ' The rotation is saved and undone, so the readout and everything drawn later keep the
        ' layout's own transform.
        Dim st = g.Save()
        g.TranslateTransform(cx, cy)
        ' A positive angle turns clockwise on screen, because y points down.
        g.RotateTransform(CSng(angle))
        Using ring As New Pen(Color.FromArgb(235, 220, 228, 238), 4.5F), tick As New Pen(Accent, 4.5F)
            g.DrawEllipse(ring, -radius, -radius, 2 * radius, 2 * radius)
            g.DrawLine(ring, -radius, 0, radius, 0)
            ' The lower spoke and the accent tick at the top show how far the wheel has turned.
            g.DrawLine(ring, 0, 0, 0, radius)
            g.DrawLine(tick, 0, -radius - 3, 0, -radius + 6)
        End Using
        g.Restore(st)
        ' Within ±2° no R or L is shown. For example, -15.6 reads "L 16°".
        Dim txt = If(angle > 2, "R ", If(angle < -2, "L ", "")) & CInt(Math.Abs(angle)).ToString() & "°"
        Text(g, txt, 16, FontStyle.Bold, Color.White, OverlayDashes.CentreX(g, txt, 16, FontStyle.Bold, r.X, r.Width), cy + radius + 8, Single.NaN, face)
    End Sub

#End Region

End Module
