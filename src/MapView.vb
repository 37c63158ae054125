Option Explicit On
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>A vector map control over real satellite imagery.</summary>
''' <remarks>
''' The satellite picture comes from the chosen provider (Esri World Imagery or Google
''' satellite) as Web Mercator tiles through <see cref="SatelliteTiles"/>, which tells the
''' control when a tile has arrived. Until then a cell shows a coarser cached tile, or
''' simply the flat fill colour.
'''
''' All the geography runs off a single world scale: at the current (fractional) zoom
''' level the whole world is 256 * 2^zoom pixels across, and every point on screen is
''' <see cref="ToScreen"/>(lat, lon). The path, the aim point and the start marker all
''' ride that scale, so panning or zooming keeps them on the right spot on the ground.
''' </remarks>
Public Class MapView
    Inherits Control

    ''' <summary>The chosen map's path: an ordered (lat, lon) list drawn as a polyline
    ''' while <see cref="ShowPath"/> is on.</summary>
    Public Property Path As (Double, Double)() = Array.Empty(Of (Double, Double))()

    ''' <summary>The aim point, drawn as a small chequered marker with a label.
    ''' Nothing while not applicable.</summary>
    Public Property AimPoint As (Double, Double)?

    ''' <summary>The confirmed starting point, drawn as a red ring (or amber when low
    ''' confidence).</summary>
    Public Property Marker As (Double, Double)?

    ''' <summary>Whether <see cref="Marker"/> is a high-confidence placement (red ring)
    ''' rather than a low-confidence one (amber ring). Only meaningful when Marker is set.</summary>
    Public Property MarkerOk As Boolean = True

    ''' <summary>Whether the chosen map's path is drawn as a polyline over the
    ''' satellite picture.</summary>
    Public Property ShowPath As Boolean = True

    Public Event PointClicked(lat As Double, lon As Double)
    Public Event ProviderUnavailable(provider As MapProvider)

    ' The view: the world point (0..1) at the middle of the control and the fractional
    ' zoom level (the whole world is 256 * 2^zoom pixels across).
    Private cx As Double = 0.5
    Private cy As Double = 0.5
    Private zoomLevel As Double = 3
    ' the deepest tile level this surface asks for
    Private tileZoomLimit As Integer = 19
    ' the provider in effect
    Private providerNow As MapProvider = MapProvider.Esri

    ' the google attribution wording for the current view and what we last asked about
    Private googleCopyright As String = ""
    Private ReadOnly attributionTimer As New Timer With {.Interval = 600}
    Private attributionAsked As String = ""

    ' mirrored sampling at the image edges so tile edges don't show up as lines
    Private Shared ReadOnly NoSeams As New ImageAttributes

    Shared Sub New()
        ' Bilinear sampling at a tile's border mirrors the tile's own edge pixels instead of
        ' blending with nothing, which would leave faint lines between tiles.
        NoSeams.SetWrapMode(WrapMode.TileFlipXY)
    End Sub

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.Selectable Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = Color.FromArgb(24, 32, 42)
        Cursor = Cursors.Cross
        AddHandler SatelliteTiles.TileArrived, AddressOf OnTileArrived
        AddHandler SatelliteTiles.EsriKeyRejected, AddressOf OnEsriKeyRejected
        AddHandler attributionTimer.Tick, AddressOf OnAttributionTimer
    End Sub

    ''' <summary>Esri refused our access key - show the note and (for Esri) tell the picker.</summary>
    Private Sub OnEsriKeyRejected()
        ' BeginInvoke runs the repaint on the control's thread. The Try covers the handle going
        ' away between the check and the call.
        If IsHandleCreated AndAlso Not IsDisposed Then
            Try
                BeginInvoke(Sub()
                                ' Repaint so the "rejected" note shows, and tell the map picker
                                ' when Esri is the provider in effect.
                                Invalidate()
                                ' providerNow is read on the UI thread at the time the repaint
                                ' runs.
                                If providerNow = MapProvider.Esri Then RaiseEvent ProviderUnavailable(MapProvider.Esri)
                            End Sub)
            Catch
            End Try
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' These are shared events that keep a reference to this control until removed, so they
        ' must be unhooked here.
        RemoveHandler SatelliteTiles.TileArrived, AddressOf OnTileArrived
        RemoveHandler SatelliteTiles.EsriKeyRejected, AddressOf OnEsriKeyRejected
        attributionTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Which satellite provider to draw. Reassigning repaints, resets the
    ''' deepest tile level to the provider's and clears the attribution.</summary>
    Public Property Provider As MapProvider
        Get
            Return providerNow
        End Get
        Set(value As MapProvider)
            providerNow = value
            tileZoomLimit = SatelliteTiles.MaxZoom(value)
            ' Clearing what was last asked makes the next tick ask again, even for an unchanged
            ' view.
            googleCopyright = ""
            attributionAsked = ""
            ViewChanged()
        End Set
    End Property

    ''' <summary>A new tile is in the cache - repaint.</summary>
    Private Sub OnTileArrived()
        If IsHandleCreated AndAlso Not IsDisposed Then
            Try
                BeginInvoke(Sub() Invalidate())
            Catch
            End Try
        End If
    End Sub

    ''' <summary>The view moved - repaint at once; when Google is the provider, restart the
    ''' attribution timer so the attribution is asked for once the view has settled.</summary>
    Private Sub ViewChanged()
        Invalidate()
        If providerNow = MapProvider.Google Then
            ' Stopping first restarts the 600 ms countdown. The attribution is only asked once the
            ' view has been still that long.
            attributionTimer.Stop()
            attributionTimer.Start()
        End If
    End Sub

#Region " -- Geography -- "

    ''' <summary>Lat / lon to fractional world coordinates (Web Mercator).</summary>
    Public Shared Sub ToWorld(lat As Double, lon As Double, ByRef wx As Double, ByRef wy As Double)
        Dim r = lat * Math.PI / 180
        wx = (lon + 180) / 360
        ' Web Mercator with x and y in 0..1, y = 0 at the north edge. For example, lat 0, lon 0
        ' gives (0.5, 0.5).
        wy = (1 - Math.Log(Math.Tan(r) + 1 / Math.Cos(r)) / Math.PI) / 2
    End Sub

    ''' <summary>World coordinates to lat / lon.</summary>
    Public Shared Sub FromWorld(wx As Double, wy As Double, ByRef lat As Double, ByRef lon As Double)
        lon = wx * 360 - 180
        ' Inverse of ToWorld. For example, wy 0.5 gives lat 0.
        lat = Math.Atan(Math.Sinh(Math.PI * (1 - 2 * wy))) * 180 / Math.PI
    End Sub

    ''' <summary>Pixels across the whole world at the current zoom level.</summary>
    Private ReadOnly Property Scale As Double
        Get
            ' For example, zoom 3 gives 2048 px and zoom 3.5 about 2896 px.
            Return 256 * (2 ^ zoomLevel)
        End Get
    End Property

    ''' <summary>Where a lat / lon falls on this control's surface.</summary>
    Public Function ToScreen(lat As Double, lon As Double) As PointF
        Dim wx As Double = Nothing, wy As Double = Nothing
        ToWorld(lat, lon, wx, wy)
        Return New PointF(CSng((wx - cx) * Scale + Width / 2),
                          CSng((wy - cy) * Scale + Height / 2))
    End Function

    ''' <summary>The lat / lon at a point on this control's surface.</summary>
    Public Sub ToLatLon(p As Point, ByRef lat As Double, ByRef lon As Double)
        FromWorld(cx + (p.X - Width / 2) / Scale, cy + (p.Y - Height / 2) / Scale, lat, lon)
    End Sub

    ''' <summary>Real-world metres across one screen pixel at the centre latitude.</summary>
    Private Function MetresPerPixel() As Double
        Dim lat As Double = Nothing, lon As Double = Nothing
        FromWorld(cx, cy, lat, lon)
        ' The equatorial circumference in metres shrinks with the cosine of latitude. For example,
        ' zoom 15 at the equator gives about 4.78 m per pixel.
        Return 40075016.686 * Math.Cos(lat * Math.PI / 180) / Scale
    End Function

#End Region

#Region " -- View control, called by the picker -- "

    ''' <summary>Move the view to dead centre with a given (fractional) zoom level.</summary>
    Public Sub CentreOn(lat As Double, lon As Double, zoom As Double)
        ToWorld(lat, lon, cx, cy)
        ' Zoom is kept within 2..22 here and in ZoomBy and the wheel handler.
        zoomLevel = Math.Max(2, Math.Min(22, zoom))
        ViewChanged()
    End Sub

    ''' <summary>Zoom (and centre) so a lat / lon frame fits comfortably in view.</summary>
    Public Sub FitTo(minLat As Double, maxLat As Double, minLon As Double, maxLon As Double)
        Dim x1 As Double = Nothing, y1 As Double = Nothing
        ' World y grows southward, so (maxLat, minLon) is the top-left corner and (minLat, maxLon)
        ' the bottom-right.
        ToWorld(maxLat, minLon, x1, y1)
        Dim x2 As Double = Nothing, y2 As Double = Nothing
        ToWorld(minLat, maxLon, x2, y2)
        cx = (x1 + x2) / 2
        cy = (y1 + y2) / 2

        ' Keeps a 30 px margin on each side. The floor of 1 avoids dividing by zero on a tiny
        ' control.
        Dim availW As Integer = Math.Max(1, Width - 60)
        Dim availH As Integer = Math.Max(1, Height - 60)
        ' need is 256 divided by the pixels per world at the zoom that fits, so zoom =
        ' -log2(need). For example, a frame 1/1024 of the world wide in 500 px gives need 0.0005,
        ' which is about zoom 10.97.
        Dim need As Double = Math.Max((x2 - x1) * 256 / availW, (y2 - y1) * 256 / availH)
        ' need is 0 when the frame is a single point, which then gets zoom 17. Fitted zooms are
        ' capped at 20, below the 22 allowed elsewhere.
        zoomLevel = If(need > 0, Math.Max(2, Math.Min(20, -Math.Log(need, 2))), 17)
        ViewChanged()
    End Sub

    ''' <summary>Zoom in or out a bit (about the centre of the view).</summary>
    Public Sub ZoomBy(levels As Double)
        zoomLevel = Math.Max(2, Math.Min(22, zoomLevel + levels))
        ViewChanged()
    End Sub

#End Region

#Region " -- Interaction -- "

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Add, Keys.Oemplus
                ZoomBy(0.5)
                e.Handled = True
            Case Keys.Subtract, Keys.OemMinus
                ZoomBy(-0.5)
                e.Handled = True
        End Select
    End Sub

    ' An ordinary left-click vs dragging the map to move it: hold the button down and
    ' move past a few pixels to drag; let go without dragging and it is a click. Scroll
    ' wheel zooms, about the point under the cursor.
    Private mouseDownAt As Point
    Private dragging As Boolean
    Private dragFromX As Double
    Private dragFromY As Double

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Taking focus lets the + and - keys zoom after a click.
        Focus()
        If e.Button = MouseButtons.Left Then
            mouseDownAt = e.Location
            dragging = False
            dragFromX = cx
            dragFromY = cy
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button = MouseButtons.Left Then
            Dim dx = e.X - mouseDownAt.X
            Dim dy = e.Y - mouseDownAt.Y
            ' 25 is 5 pixels squared. Movement of up to 5 pixels still counts as a click.
            If Not dragging AndAlso dx * dx + dy * dy > 25 Then
                dragging = True
                Cursor = Cursors.SizeAll
            End If
            If dragging Then
                ' Offsets from the centre saved at mouse-down rather than adding up per move, so
                ' rounding can't drift. The minus sign makes the ground follow the cursor.
                cx = dragFromX - dx / Scale
                cy = dragFromY - dy / Scale
                ViewChanged()
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            If dragging Then
                dragging = False
                Cursor = Cursors.Cross
            Else
                Dim lat As Double = Nothing, lon As Double = Nothing
                ToLatLon(e.Location, lat, lon)
                RaiseEvent PointClicked(lat, lon)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' zoom about the point under the cursor so it stays put
        Dim wx As Double = cx + (e.X - Width / 2) / Scale
        Dim wy As Double = cy + (e.Y - Height / 2) / Scale
        zoomLevel = Math.Max(2, Math.Min(22, zoomLevel + 0.5 * Math.Sign(e.Delta)))
        cx = wx - (e.X - Width / 2) / Scale
        cy = wy - (e.Y - Height / 2) / Scale
        ViewChanged()
    End Sub

#End Region

#Region " -- Drawing -- "

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' The tiles go down first and the vectors on top. The logo comes before the scale bar
        ' because the bar is placed after the logo's right edge.
        g.Clear(BackColor)
        DrawTiles(g)
        g.SmoothingMode = SmoothingMode.AntiAlias

        DrawPath(g)
        DrawAimPoint(g)
        DrawMarker(g)
        Dim scaleBarEdge = DrawLogo(g)
        DrawScaleBar(g, scaleBarEdge)
        DrawAttribution(g)

        ' A rejected key takes precedence over the failure count, so only one note shows.
        If SatelliteTiles.IsKeyRejected(providerNow) Then
            DrawNote(g, "Esri's imagery isn't available right now (its access key has expired)." & vbCrLf &
                       "A new key is picked up automatically when TalvaLin next starts online.")
        ElseIf SatelliteTiles.ConsecutiveFailures >= 4 Then
            DrawNote(g, "Couldn't load the satellite images. Check the internet connection.")
        End If
    End Sub

    ''' <summary>Paint the satellite picture: ask for the tiles for the view, draw whatever
    ''' has arrived and stand in cached tiles from coarser levels for any gaps. Also lowers
    ''' the top zoom level whenever the provider turned out not to have deeper tiles.</summary>
    Private Sub DrawTiles(g As Graphics)
        g.InterpolationMode = InterpolationMode.Bilinear
        g.PixelOffsetMode = PixelOffsetMode.Half

        ' Imagery comes at whole zoom levels: the level drawn is the whole part of the
        ' zoom, capped at the deepest level this control asks for.
        Dim drawLevel = CInt(Math.Max(0, Math.Min(tileZoomLimit, Math.Floor(zoomLevel + 0.0001))))
        ' the number of tiles across the world at that level
        Dim acrossTiles = 1 << drawLevel
        ' the world position of the top-left corner of the control
        Dim originWX = cx - Width / 2 / Scale
        Dim originWY = cy - Height / 2 / Scale
        ' the range of the tile columns (x) and rows (y) that fall within the view
        Dim firstX = CInt(Math.Floor(originWX * acrossTiles))
        Dim firstY = CInt(Math.Floor(originWY * acrossTiles))
        Dim lastX = CInt(Math.Floor((originWX + Width / Scale) * acrossTiles))
        Dim lastY = CInt(Math.Floor((originWY + Height / Scale) * acrossTiles))
        Dim levelMissing = False
        Dim noTile As Boolean

        ' Each visible tile cell is drawn from the tile at the draw level; where that
        ' hasn't arrived, a cached tile from a coarser level stands in, cropped to the
        ' cell's share of it.
        For yTile = Math.Max(0, firstY) To Math.Min(acrossTiles - 1, lastY)
            For xTile = Math.Max(0, firstX) To Math.Min(acrossTiles - 1, lastX)
                ' Each edge is floored from the tile boundary on its own, so neighbouring cells
                ' share the same pixel edge and leave no gaps or overlaps.
                Dim cellLeft As Integer = CInt(Math.Floor((CDbl(xTile) / acrossTiles - originWX) * Scale))
                Dim cellTop As Integer = CInt(Math.Floor((CDbl(yTile) / acrossTiles - originWY) * Scale))
                Dim cellRight As Integer = CInt(Math.Floor((CDbl(xTile + 1) / acrossTiles - originWX) * Scale))
                Dim cellBottom As Integer = CInt(Math.Floor((CDbl(yTile + 1) / acrossTiles - originWY) * Scale))
                Dim rect As New Rectangle(cellLeft, cellTop, cellRight - cellLeft, cellBottom - cellTop)
                Dim exact = SatelliteTiles.GetTile(providerNow, drawLevel, xTile, yTile, noTile)
                If exact IsNot Nothing Then
                    g.DrawImage(exact, rect, 0, 0, exact.Width, exact.Height, GraphicsUnit.Pixel, NoSeams)
                Else
                    If noTile Then levelMissing = True
                    ' A borrowed tile is drawn into the cell too - only its source square
                    ' is narrower - so it lands on exactly the grid.
                    For borrow = 1 To Math.Min(6, drawLevel)
                        Dim seen = SatelliteTiles.CachedTile(providerNow, drawLevel - borrow,
                                                             xTile >> borrow, yTile >> borrow)
                        If seen IsNot Nothing Then
                            Dim sourceSide = seen.Width / CSng(1 << borrow)
                            g.DrawImage(seen, rect,
                                        (xTile And ((1 << borrow) - 1)) * sourceSide,
                                        (yTile And ((1 << borrow) - 1)) * sourceSide,
                                        sourceSide, sourceSide, GraphicsUnit.Pixel, NoSeams)
                            Exit For
                        End If
                    Next
                End If
            Next
        Next
        ' The provider turned out not to have deeper tiles than this - do not ask for them again.
        If levelMissing AndAlso drawLevel > 12 AndAlso drawLevel <= tileZoomLimit Then
            tileZoomLimit = drawLevel - 1
            Invalidate()
        End If
    End Sub

    ''' <summary>The chosen map's path (if <see cref="ShowPath"/>): an ordered polyline in
    ''' a bright colour, so it stands out against the map.</summary>
    Private Sub DrawPath(g As Graphics)
        If Path IsNot Nothing AndAlso Path.Length >= 2 AndAlso ShowPath Then
            Dim ps(0 To Path.Length - 1) As PointF
            For v = 0 To Path.Length - 1
                ps(v) = ToScreen(Path(v).Item1, Path(v).Item2)
            Next
            Using pen As New Pen(Color.FromArgb(130, 255, 214, 0), 1.0F)
                g.DrawLines(pen, ps)
            End Using
        End If
    End Sub

    ''' <summary>The aim point (only while <see cref="AimPoint"/> is set): a chequered
    ''' flag on a short pole, with a label beside it.</summary>
    Private Sub DrawAimPoint(g As Graphics)
        If Not AimPoint.HasValue Then Exit Sub
        Dim aim = ToScreen(AimPoint.Value.Item1, AimPoint.Value.Item2)
        Dim Sq = 4.0F
        For cx2 = 0 To 3
            For cy2 = 0 To 2
                Using b As New SolidBrush(If((cx2 + cy2) Mod 2 = 0, Color.Black, Color.White))
                    g.FillRectangle(b, aim.X + cx2 * Sq, aim.Y - 14 + cy2 * Sq, Sq, Sq)
                End Using
            Next
        Next
        Using pen As New Pen(Color.White, 1.5F)
            g.DrawLine(pen, aim.X, aim.Y, aim.X, aim.Y - 14)
        End Using
        DrawLabel(g, "AiM's line", New PointF(aim.X + 18, aim.Y - 14), Color.White)
    End Sub

    ''' <summary>The confirmed-start marker (only while <see cref="Marker"/> is set): a red ring
    ''' (high confidence) or orange ring (low confidence) with a dot in the middle, over a
    ''' dark casing so the ring is readable over any terrain.</summary>
    Private Sub DrawMarker(g As Graphics)
        If Not Marker.HasValue Then Exit Sub
        Dim m = Marker.Value
        Dim spot = ToScreen(m.Item1, m.Item2)
        Dim ring = If(MarkerOk, Color.FromArgb(255, 40, 40), Color.Orange)
        Dim R = 8.0F
        Using rim As New Pen(Color.FromArgb(160, 0, 0, 0), 4.0F)
            g.DrawEllipse(rim, spot.X - R, spot.Y - R, 2 * R, 2 * R)
        End Using
        Using pen As New Pen(ring, 2.0F)
            g.DrawEllipse(pen, spot.X - R, spot.Y - R, 2 * R, 2 * R)
        End Using
        Using b As New SolidBrush(ring)
            g.FillEllipse(b, spot.X - 1.5F, spot.Y - 1.5F, 3, 3)
        End Using
    End Sub

    ' The Google logo: the variant for non-white backgrounds, loaded once from the embedded resource.
    Private Shared logoImage As Image
    Private Shared logoLooked As Boolean

    ''' <summary>Draw the Google logo bottom left when the view is on Google imagery;
    ''' reports the x coordinate just past it so the scale bar can sit beside it.</summary>
    Private Function DrawLogo(g As Graphics) As Single
        ' With no logo the scale bar starts at x 10.
        If providerNow <> MapProvider.Google Then Return 0
        Dim logoW As Single
        If Not logoLooked Then
            ' Set before loading, so a missing or unreadable resource is looked for only once. The
            ' wordmark is then drawn on every paint.
            logoLooked = True
            Try
                Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
                Dim resourceName = asm.GetManifestResourceNames.FirstOrDefault(
                    Function(n) n.EndsWith(".google_on_non_white.png", StringComparison.OrdinalIgnoreCase))
                If resourceName IsNot Nothing Then
                    Using s = asm.GetManifestResourceStream(resourceName)
                        logoImage = New Bitmap(s)
                    End Using
                End If
            Catch
            End Try
        End If
        If logoImage IsNot Nothing Then
            Dim logoH = 18.0F
            ' Keeps the logo's aspect ratio at 18 px high.
            logoW = logoH * logoImage.Width / logoImage.Height
            g.DrawImage(logoImage, 8.0F, Height - logoH - 6.0F, logoW, logoH)
            Return 8.0F + logoW
        End If
        ' fall back to the wordmark where the logo graphic is missing
        Using logoFont As New Font("Segoe UI Semibold", 11)
            DrawLabel(g, "Google", New PointF(8, Height - 24), Color.White, logoFont)
            Return 8.0F + g.MeasureString("Google", logoFont).Width
        End Using
    End Function

    ''' <summary>Draw the scale bar in real metres / km: a round figure, the widest one that
    ''' still fits (beside the logo rather than underneath it).</summary>
    Private Sub DrawScaleBar(g As Graphics, leftEdge As Single)
        Dim metres = MetresPerPixel()
        If metres <= 0 Then Exit Sub
        Dim barMetres As Double = metres * 120
        ' Picks the largest round length up to 120 px worth. At 4.78 m/px that is 500 m, a bar of
        ' about 105 px. Nothing fits under 1 m, so LastOrDefault gives 0, which becomes 1 m.
        Dim chosen = {1, 2, 5, 10, 20, 50, 100, 200, 500, 1000, 2000, 5000, 10000}.LastOrDefault(Function(v) v <= barMetres)
        If chosen = 0 Then chosen = 1
        Dim barW = CSng(chosen / metres)
        Dim x0 = leftEdge + 10, y = Height - 14.0F
        Using pen As New Pen(Color.White, 2)
            g.DrawLine(pen, x0, y, x0 + barW, y)
            g.DrawLine(pen, x0, y - 5, x0, y)
            g.DrawLine(pen, x0 + barW, y - 5, x0 + barW, y)
        End Using
        ' Integer division gives whole kilometres, so 2000 shows as "2 km".
        DrawLabel(g, If(chosen >= 1000, $"{chosen \ 1000} km", $"{chosen} m"),
                  New PointF(x0 + 4 + barW, y - 14), Color.White)
    End Sub

    ''' <summary>The imagery providers' attribution - Google publishes who owned the picture
    ''' where (as required by the terms of its tiles); Esri has a static statement.</summary>
    Private Sub DrawAttribution(g As Graphics)
        Dim line As String = If(providerNow = MapProvider.Google, googleCopyright, SatelliteTiles.EsriAttribution)
        If Not String.IsNullOrWhiteSpace(line) Then
            Using ft As New Font("Segoe UI", 7.5F)
                Dim textSize = g.MeasureString(line, ft)
                Dim bgRect As New RectangleF(Width - textSize.Width - 6, Height - textSize.Height - 2,
                                             textSize.Width + 6, textSize.Height + 2)
                Using bgB As New SolidBrush(Color.FromArgb(170, 255, 255, 255))
                    g.FillRectangle(bgB, bgRect)
                End Using
                g.DrawString(line, ft, Brushes.Black, bgRect.X + 3, bgRect.Y + 1)
            End Using
        End If
    End Sub

    ''' <summary>A short note drawn at the top centre - used when the satellite
    ''' pictures can't be had.</summary>
    Private Sub DrawNote(g As Graphics, text As String)
        Using ft As New Font("Segoe UI", 10)
            Dim textSize = g.MeasureString(text, ft)
            Dim box As New RectangleF((Width - textSize.Width) / 2 - 10, 12,
                                      textSize.Width + 20, textSize.Height + 10)
            Using bgB As New SolidBrush(Color.FromArgb(220, 30, 30, 30))
                g.FillRectangle(bgB, box)
            End Using
            g.DrawString(text, ft, Brushes.White, box.X + 10, box.Y + 5)
        End Using
    End Sub

    ''' <summary>Draw a faint black shadow with the coloured, readable text on top.</summary>
    Private Shared Sub DrawLabel(g As Graphics, text As String, at As PointF, colour As Color,
                                 Optional font As Font = Nothing)
        Dim f = If(font, New Font("Segoe UI Semibold", 8.5F))
        Try
            Using shadow As New SolidBrush(Color.FromArgb(200, 0, 0, 0))
                g.DrawString(text, f, shadow, at.X + 1, at.Y + 1)
            End Using
            Using b As New SolidBrush(colour)
                g.DrawString(text, f, b, at)
            End Using
        Finally
            ' Only the font created here is disposed. A font passed in stays the caller's.
            If font Is Nothing Then f.Dispose()
        End Try
    End Sub

    ''' <summary>The view has settled: ask for the Google attribution for it (once per
    ''' view) and draw the answer when it arrives.</summary>
    Private Async Sub OnAttributionTimer(sender As Object, e As EventArgs)
        attributionTimer.Stop()
        If providerNow <> MapProvider.Google OrElse Width < 2 OrElse Height < 2 Then Exit Sub
        Dim topLat As Double = Nothing, leftLon As Double = Nothing, bottomLat As Double = Nothing, rightLon As Double = Nothing
        ToLatLon(New Point(0, 0), topLat, leftLon)
        ToLatLon(New Point(Width, Height), bottomLat, rightLon)
        ' Ask at the tile level the imagery is drawn at.
        Dim detailZoom = CInt(Math.Max(0, Math.Min(tileZoomLimit, Math.Floor(zoomLevel))))
        Dim ask = $"{detailZoom}|{topLat:F4}|{leftLon:F4}|{bottomLat:F4}|{rightLon:F4}"
        ' A view that is unchanged to 4 decimals at the same level asks nothing again.
        If ask = attributionAsked Then Exit Sub
        attributionAsked = ask
        ' Passes top latitude, bottom latitude, right longitude and left longitude, in that order.
        Dim answer = Await SatelliteTiles.GoogleAttributionAsync(detailZoom, topLat, bottomLat, rightLon, leftLon)
        ' The provider may have changed, or a newer view may have been asked about, during the
        ' await. In either case this answer is dropped.
        If providerNow = MapProvider.Google AndAlso attributionAsked = ask Then
            googleCopyright = answer
            Invalidate()
        End If
    End Sub

#End Region

End Class
