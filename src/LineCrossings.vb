Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Works out what you did relative to a checkpoint line from the telemetry itself: where your
''' track passes a chosen point, going the direction you were travelling there.
''' Same maths for a map click, a pasted co-ordinate, or a point read off the screen.
''' </summary>
Public NotInheritable Class LineCrossings
    Private Sub New()
    End Sub


    Private Const EarthRadius As Double = 6371000.0
    Private Const MaxSideMetres As Double = 20.0   ' doesn't count as a crossing beyond this distance along the line
    Private Const MinSpeedKmh As Double = 15.0    ' a lap at below this isn't a clean one
    Private Const MinSecondsApart As Double = 5.0    ' closer together than this and it's the same crossing read twice

    ' Equirectangular offset from an anchor point, in metres. Good enough for distances this small.
    Private Shared Sub ToMetres(lat As Double, lon As Double, lat0 As Double, lon0 As Double, ByRef x As Double, ByRef y As Double)
        Dim deg = Math.PI / 180.0
        ' Longitude degrees shrink with the cosine of latitude: at 60 degrees north, 0.00001
        ' degrees of longitude is about 1.11 m times 0.5, roughly 0.56 m.
        x = (lon - lon0) * deg * EarthRadius * Math.Cos(lat0 * deg)
        y = (lat - lat0) * deg * EarthRadius
    End Sub

    Public Shared Function DistanceMetres(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim x As Double, y As Double
        ToMetres(lat2, lon2, lat1, lon1, x, y)
        Return Math.Sqrt(x * x + y * y)
    End Function


    ' --- one place decides "this session really has a track", and everyone asks it

    Private Shared Function HasPosition(s As TelemetrySample) As Boolean
        ' A reading at exactly 0,0 counts as having no position.
        Return s.Lat <> 0 OrElse s.Lon <> 0
    End Function

    ''' True once the session is loaded AND has at least one recorded position; this is the
    ''' yes/no for whether a line can be worked out from telemetry in the first place.
    Public Shared Function HasGps(data As TelemetryData) As Boolean
        ' A loaded session whose readings are all at 0,0 counts as having no GPS.
        Return data IsNot Nothing AndAlso data.IsLoaded AndAlso data.Samples.Any(Function(s) HasPosition(s))
    End Function


    ' --- where is the point, and what direction is the track heading there
    '
    ' A recorded reading has no velocity vector, so the direction comes from the movement
    ' between consecutive readings near the point.

    ''' Distance in metres from the point to the nearest recorded reading, or Double.MaxValue
    ''' when the session has no positions.
    Public Shared Function NearestDistanceMetres(data As TelemetryData, lat As Double, lon As Double) As Double
        Dim best As Double = Double.MaxValue
        For Each s As TelemetrySample In data.Samples
            If Not HasPosition(s) Then Continue For
            Dim x As Double, y As Double
            ToMetres(s.Lat, s.Lon, lat, lon, x, y)
            ' Squared distances are compared, and the square root is taken once at the end.
            best = Math.Min(best, x * x + y * y)
        Next
        ' This leaves the no-position result as Double.MaxValue instead of taking its square root.
        Return If(best = Double.MaxValue, Double.MaxValue, Math.Sqrt(best))
    End Function

    ''' Eastings and northings of every reading from the point, once, so the crossing and the
    ''' heading don't each re-project the whole session.
    Private Shared Sub Relative(s As TelemetrySample(), lat As Double, lon As Double,
                         ByRef xs As Double(), ByRef ys As Double())
        Dim n = s.Length
        ' The arrays line up index for index with the samples, and entries for readings without a
        ' position stay zero, so every reader must skip them through HasPosition or IsUsable.
        ReDim xs(n - 1), ys(n - 1)
        For i = 0 To n - 1
            If Not HasPosition(s(i)) Then Continue For
            ToMetres(s(i).Lat, s(i).Lon, lat, lon, xs(i), ys(i))
        Next
    End Sub

    ''' The moving interval that starts nearest the point gives the direction of travel there,
    ''' smoothed over the nearby intervals that agree with it. Returns False when nothing
    ''' moving fast enough is found.
    Private Shared Function DirectionAt(s As TelemetrySample(), xs As Double(), ys As Double(),
                                 ByRef ux As Double, ByRef uy As Double) As Boolean
        Dim n = s.Length
        Dim best = -1
        Dim bestD2 As Double = Double.MaxValue
        Dim sx As Double, sy As Double                    ' smoothed direction
        For i = 0 To n - 2
            If Not IsUsable(s, i) OrElse s(i).Speed < MinSpeedKmh Then Continue For
            Dim d2 = xs(i) * xs(i) + ys(i) * ys(i)
            If d2 < bestD2 Then bestD2 = d2 : best = i
        Next
        If best < 0 Then Return False
        ux = xs(best + 1) - xs(best) : uy = ys(best + 1) - ys(best)
        Normalise(ux, uy)

        ' Average the nearby intervals that roughly agree with the nearest one, so a single
        ' interval beside a bend doesn't decide the direction on its own.
        sx = 0 : sy = 0
        For i = 0 To n - 2
            If Not IsUsable(s, i) OrElse s(i).Speed < MinSpeedKmh OrElse
               xs(i) * xs(i) + ys(i) * ys(i) > 225.0 Then Continue For
            Dim mx = xs(i + 1) - xs(i), my = ys(i + 1) - ys(i)
            Normalise(mx, my)
            ' A dot above 0.7 keeps intervals within about 45.6 degrees of the nearest one.
            If mx * ux + my * uy > 0.7 Then sx += mx : sy += my
        Next
        ' When no interval within 15 m agrees, the sum stays zero and the nearest interval's
        ' direction is kept.
        If sx <> 0 OrElse sy <> 0 Then ux = sx : uy = sy : Normalise(ux, uy)
        Return True
    End Function

    ''' The direction you were travelling at the nearest bit of the track as a bearing, degrees
    ''' clockwise from north. On a non-GPS session, or when no direction can be found, returns 0.
    Public Shared Function HeadingAt(data As TelemetryData, lat As Double, lon As Double) As Double
        If Not HasGps(data) Then Return 0
        Dim xs As Double() = Nothing, ys As Double() = Nothing
        Relative(data.Samples, lat, lon, xs, ys)
        Dim ux As Double, uy As Double
        If Not DirectionAt(data.Samples, xs, ys, ux, uy) Then Return 0
        ' With x east and y north, Atan2(x, y) gives compass degrees, so due east (1, 0) gives 90.
        Dim deg = Math.Atan2(ux, uy) * 180.0 / Math.PI               ' east over north, so compass degrees
        ' This maps -90 to 270, keeping the bearing within 0 to 360.
        Return If(deg < 0, deg + 360.0, deg)
    End Function


    ''' The position at session time t, interpolated between the two surrounding readings.
    ''' True when the time falls inside the session and both readings have real co-ordinates;
    ''' False otherwise.
    Public Shared Function PositionAt(data As TelemetryData, t As Double,
                               ByRef lat As Double, ByRef lon As Double) As Boolean
        If Not HasGps(data) OrElse t < 0 Then Return False
        ' This assumes evenly spaced readings: at a 0.1 s period, t = 2.35 gives pos 23.5, so i is
        ' 23 and f is 0.5.
        Dim pos = t / data.SamplePeriodSeconds
        Dim i = CInt(Math.Floor(pos))
        ' A time at or after the last reading has no following reading to interpolate with, so it
        ' returns False.
        If i < 0 OrElse i + 1 >= data.Samples.Length Then Return False
        Dim a = data.Samples(i), b = data.Samples(i + 1)
        If Not HasPosition(a) OrElse Not HasPosition(b) Then Return False
        Dim f = pos - i
        lat = a.Lat + f * (b.Lat - a.Lat)
        lon = a.Lon + f * (b.Lon - a.Lon)
        Return True
    End Function

    ''' Each time the track crosses the line through the point, going the direction of travel
    ''' found there. Each crossing carries its interpolated time and speed; crossings closer
    ''' together than MinSecondsApart count once.
    Public Shared Function Find(data As TelemetryData, lat As Double, lon As Double) As List(Of LineCrossing)
        Dim result As New List(Of LineCrossing)
        If Not HasGps(data) Then Return result
        Dim s = data.Samples, n = s.Length
        ' The direction of travel at the point. Without one there are no crossings.
        Dim xs As Double() = Nothing, ys As Double() = Nothing
        Call Relative(s, lat, lon, xs, ys)
        Dim ux As Double, uy As Double
        If Not DirectionAt(s, xs, ys, ux, uy) Then Return result
        ' Unit normal to the heading: the direction along the line itself.
        Dim nx = -uy, ny = ux

        For i = 0 To n - 2
            If Not IsUsable(s, i) Then Continue For
            ' The line runs through the point at right angles to the heading, so this dot product
            ' is the signed distance from that line, negative behind it.
            Dim dA = xs(i) * ux + ys(i) * uy                          ' distance along the heading before; dB is afterwards
            Dim dB = xs(i + 1) * ux + ys(i + 1) * uy
            ' Only intervals that go from behind the line to on or past it count, so a reading
            ' exactly on the line is treated as already past it and a later crossing back is
            ' ignored.
            If dA >= 0 OrElse dB < 0 Then Continue For   ' this interval doesn't pass the line going forwards

            ' Where the segment crosses the line.
            Dim segx = xs(i + 1) - xs(i), segy = ys(i + 1) - ys(i)
            Dim len = Math.Sqrt(segx * segx + segy * segy)
            If len <= 0 Then Continue For
            ' A dot of 0.5 between unit vectors allows a segment up to 60 degrees off the heading.
            If (segx * ux + segy * uy) / len < 0.5 Then Continue For   ' going by the line the wrong way

            ' This is the fraction of the interval at which the line is reached: dA = -2 m and dB
            ' = 6 m give t = 0.25.
            Dim t = -dA / (dB - dA)                                 ' 0 at the first reading, 1 at the second
            Dim ix = xs(i) + t * segx, iy = ys(i) + t * segy
            ' ix, iy is measured from the point, so the dot with the normal is how far from the
            ' point the crossing lies along the line.
            If Math.Abs(ix * nx + iy * ny) > MaxSideMetres Then Continue For   ' too far along the line to count
            Dim speed = s(i).Speed + t * (s(i + 1).Speed - s(i).Speed)
            If speed < MinSpeedKmh Then Continue For   ' a lap at this speed isn't a clean one
            ' The time comes from the readings' own Time values, not from the sample period.
            Dim ts = s(i).Time + t * (s(i + 1).Time - s(i).Time)
            ' This compares against the last crossing kept, not the last one seen, so a run of
            ' crossings less than 5 s apart keeps only its first.
            If result.Count > 0 AndAlso ts - result(result.Count - 1).Time < MinSecondsApart Then Continue For    ' same crossing recorded twice
            result.Add(New LineCrossing With {.Time = ts, .Speed = speed})
        Next
        Return result
    End Function

    Private Shared Function IsUsable(s As TelemetrySample(), i As Integer) As Boolean
        ' i + 1 must exist, so callers stop at n - 2.
        Return HasPosition(s(i)) AndAlso HasPosition(s(i + 1))
    End Function

    Private Shared Sub Normalise(ByRef x As Double, ByRef y As Double)
        Dim l = Math.Sqrt(x * x + y * y)
        ' A zero-length vector stays zero.
        If l > 0 Then x /= l : y /= l
    End Sub


    ' --- the panel display, as text
    '
    ' RS3 can show the cursor's reading as "Latitude ..." / "Longitude ..." rows, or as a
    ' "Sess T" row with the session time.
    Private Shared Function CoordinateNumbers(ByVal text As String) As List(Of Double)
        Dim result As New List(Of Double)
        ' At least three decimal places are required, so whole numbers and one-decimal values such
        ' as speeds are not taken as co-ordinates. The decimal comma is accepted.
        For Each m As Match In Regex.Matches(text, "-?\d{1,3}[.,]\d{3,}")
            Dim v As Double
            If Double.TryParse(m.Value.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then
                result.Add(v)
            End If
        Next
        Return result
    End Function


    ''' Lat and lon from a co-ordinate string typed in or pasted in. A hemisphere letter S or W
    ''' turns a positive number negative; degree signs and other marks are ignored.
    ''' False when the string doesn't look like a lat/lon.
    Public Shared Function TryParseTyped(ByVal text As String, ByRef lat As Double, ByRef lon As Double) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim numbers = CoordinateNumbers(text)
        If numbers.Count < 2 Then Return False
        lat = numbers(0)
        lon = numbers(1)
        Dim u = text.ToUpperInvariant()
        ' The sign flips only when a lone S follows a digit, with an optional degree sign, and
        ' only on a positive number.
        If lat > 0 AndAlso Regex.IsMatch(u, "\d\s*°?\s*S\b") Then lat = -lat
        If lon > 0 AndAlso Regex.IsMatch(u, "\d\s*°?\s*W\b") Then lon = -lon
        ' The range is checked after the signs are applied.
        Return Math.Abs(lat) <= 90 AndAlso Math.Abs(lon) <= 180
    End Function

    ''' The value text beside a labelled row, or Nothing when the label isn't found. The value is
    ''' either on the label's own line or on the nearest line at the same height.
    Public Shared Function ValueOnRow(lines As List(Of OcrLine), label As String) As String
        Dim row = lines.FirstOrDefault(Function(l) l.Text.IndexOf(label, StringComparison.OrdinalIgnoreCase) >= 0)
        If row Is Nothing Then Return Nothing
        Dim afterLabel = row.Text.Substring(row.Text.IndexOf(label, StringComparison.OrdinalIgnoreCase) + label.Length)
        Dim valueRx = New Regex("\d{1,3}[.,]\d{3,}")
        If valueRx.IsMatch(afterLabel) Then Return afterLabel
        ' The OCR may read the label and its value as separate lines; take the value line
        ' at the same height that starts closest to the label's end.
        Dim rowY = row.Bounds.Top + row.Bounds.Height / 2
        Dim value = lines.Where(Function(l) l IsNot row AndAlso valueRx.IsMatch(l.Text) AndAlso
                                  Math.Abs(l.Bounds.Top + l.Bounds.Height / 2 - rowY) < row.Bounds.Height * 0.6) _
                         .OrderBy(Function(l) Math.Abs(l.Bounds.Left - row.Bounds.Right)).FirstOrDefault()
        Return value?.Text
    End Function

    ''' The possible readings of an OCR value: its decimal part kept whole, then cut by one
    ''' and two digits (never below three), longest first.
    Public Shared Function Candidates(ocrValue As String) As List(Of Double)
        Dim result As New List(Of Double)
        If String.IsNullOrEmpty(ocrValue) Then Return result
        Dim m = Regex.Match(ocrValue, "(\d{1,3})[.,](\d{3,})")
        If Not m.Success Then Return result
        Dim whole = m.Groups(1).Value, frac = m.Groups(2).Value
        ' "51.12345" yields 51.12345, 51.1234 and 51.123 in turn, truncated rather than rounded.
        For keep = frac.Length To Math.Max(3, frac.Length - 2) Step -1
            Dim v As Double
            If Double.TryParse(whole & "." & frac.Substring(0, keep),
                               NumberStyles.Float, CultureInfo.InvariantCulture, v) Then result.Add(v)
        Next
        Return result
    End Function

    ''' Picks the pair of candidate readings of the latitude and longitude text that lies closest
    ''' to the session's track. Sets lat and lon and returns the distance to the track, or
    ''' Double.MaxValue when no pair could be read.
    Public Shared Function ResolveAgainstSession(data As TelemetryData,
                                                 latText As String, lonText As String,
                                                 ByRef lat As Double, ByRef lon As Double) As Double
        ' The panel text carries no sign; take the hemisphere from the session's first position.
        Dim refPoint = data.Samples.FirstOrDefault(Function(s) HasPosition(s))
        ' Candidates never carry a minus sign, so the first position's hemisphere decides both
        ' signs.
        Dim signLat = If(refPoint.Lat < 0, -1.0, 1.0)
        Dim signLon = If(refPoint.Lon < 0, -1.0, 1.0)
        Dim best As Double = Double.MaxValue
        For Each latC As Double In Candidates(latText)
            For Each lonC As Double In Candidates(lonText)
                Dim dist = NearestDistanceMetres(data, latC * signLat, lonC * signLon)
                ' The comparison is strict, so on a tie the earlier, longer candidate is kept.
                If dist < best Then best = dist : lat = latC * signLat : lon = lonC * signLon
            Next
        Next
        Return best
    End Function


    ''' <summary>
    ''' Works out the cursor position from the text of an RS3 panel: the latitude/longitude rows
    ''' when they resolve against the session, otherwise the session time row, accepted only when
    ''' the panel's GPS speed agrees with the recorded speed at that time.
    ''' </summary>
    Public Shared Function InterpretPanel(lines As List(Of OcrLine), data As TelemetryData) As Rs3CursorReading
        Dim result As New Rs3CursorReading()
        If lines Is Nothing OrElse data Is Nothing Then Return result

        Dim latRow = lines.FirstOrDefault(Function(l) l.Text.IndexOf("Latitude", StringComparison.OrdinalIgnoreCase) >= 0)
        Dim lonRow = lines.FirstOrDefault(Function(l) l.Text.IndexOf("Longitude", StringComparison.OrdinalIgnoreCase) >= 0)
        Dim latText = ValueOnRow(lines, "Latitude")
        Dim lonText = ValueOnRow(lines, "Longitude")
        If latText IsNot Nothing AndAlso lonText IsNot Nothing Then
            result.RowsSeen = True
            ' ValueOnRow returns Nothing when the label row is missing, so both rows exist here.
            result.RowsBounds = Rectangle.Union(latRow.Bounds, lonRow.Bounds)
            Dim lat As Double, lon As Double
            Dim distance = ResolveAgainstSession(data, latText, lonText, lat, lon)
            ' The session time is tried only when no pair could be read at all. A pair farther
            ' than 30 m still returns, with Found False.
            If distance < Double.MaxValue Then
                result.Lat = lat : result.Lon = lon : result.DistanceToPath = distance
                result.FromLatLon = True : result.Found = distance <= 30.0
                Return result
            End If
        End If

        ' Fallback: the session time row, in milliseconds.
        Dim tRow = lines.FirstOrDefault(Function(l) l.Text.Replace(" ", "").IndexOf("SessT", StringComparison.OrdinalIgnoreCase) >= 0)
        If tRow Is Nothing Then Return result
        ' When there is no ']', IndexOf gives -1 and the whole row text is used. Every digit left
        ' in it is joined into one number.
        Dim digits = Regex.Replace(tRow.Text.Substring(tRow.Text.IndexOf("]"c) + 1), "[^\d]", "")
        If digits.Length = 0 Then Return result
        Dim v As Long
        ' Too many digits overflow a Long, and TryParse then fails.
        If Not Long.TryParse(digits, v) Then Return result
        result.RowsSeen = True : result.RowsBounds = tRow.Bounds
        ' 83450 ms becomes 83.45 s.
        Dim seconds = v / 1000.0
        Dim sample = data.GetSampleAt(seconds)
        If Not sample.HasValue Then Return result
        Dim interpLat As Double, interpLon As Double
        If Not PositionAt(data, seconds, interpLat, interpLon) Then Return result
        Dim speedAgrees = lines.Where(Function(l) l.Text.IndexOf("GPS Speed", StringComparison.OrdinalIgnoreCase) >= 0) _
                  .SelectMany(Function(l)
                                  Dim xs As New List(Of Double)
                                  ' Panel speeds are read with one decimal and compared to the
                                  ' reading at that time, within 1.5.
                                  For Each m As Match In Regex.Matches(l.Text, "\d{1,3}[.,]\d")
                                      Dim d As Double
                                      If Double.TryParse(m.Value.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then xs.Add(d)
                                  Next
                                  Return xs
                              End Function).Any(Function(x) Math.Abs(x - sample.Value.Speed) <= 1.5)
        If Not speedAgrees Then Return result
        result.Lat = interpLat : result.Lon = interpLon : result.SessionTime = seconds
        ' The position is taken from the track itself, so its distance to the path is zero.
        result.FromLatLon = False : result.DistanceToPath = 0 : result.Found = True
        Return result
    End Function
End Class
