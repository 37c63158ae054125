''' <summary>A recorded lap to measure against: its own (lat, lon) trace projected
''' onto a local metres plane, with the elapsed lap seconds at each point.
''' [Source]/[LapIndex] identify the lap the waypoints were taken from.</summary>
Public Class ReferenceLap
    Public Property Label As String = "BEST"
    Public Property Description As String = ""
    Public Property LapSeconds As Double
    ' Lap-local waypoints: the projected plane coordinates and the elapsed seconds
    ' into the lap there.
    Friend X() As Double = {}
    Friend Y() As Double = {}
    Friend T() As Double = {}
    Friend OriginLat As Double
    Friend OriginLon As Double
    Friend LonScale As Double ' metres per degree of longitude at OriginLat
    ' The recording and lap this trace was drawn from.
    Friend Source As TelemetryData = Nothing
    Friend LapIndex As Integer

    Public ReadOnly Property IsUsable As Boolean
        Get
            ' Fewer than 20 waypoints makes a lap unusable: FromLap then returns Nothing, and
            ' ComputeValues skips any lap given such a reference.
            Return X.Length >= 20
        End Get
    End Property

    Friend Sub Project(lat As Double, lon As Double, ByRef px As Double, ByRef py As Double)
        px = (lon - OriginLon) * LonScale
        ' Equirectangular approximation with about 110540 m per degree of latitude, so 0.001°
        ' north is about 110.5 m.
        py = (lat - OriginLat) * 110540.0
    End Sub

    ''' <summary>The index of the quickest lap after lap 0 that lasted more than
    ''' 10 seconds. 0 when no lap qualifies.</summary>
    Public Shared Function FindFastestLap(data As TelemetryData) As Integer
        Dim bestLap As Integer = 0
        Dim bestSeconds As Double = Double.MaxValue
        If data Is Nothing Then Return bestLap
        ' The loop stops at Count-2 so every candidate has a following start, which means it is
        ' complete. The strict < keeps the earlier lap on a tie.
        For i As Integer = 1 To data.LapStarts.Count - 2
            Dim duration As Double? = data.GetLapDuration(i)
            If duration.HasValue AndAlso duration.Value > 10 AndAlso duration.Value < bestSeconds Then
                bestSeconds = duration.Value
                bestLap = i
            End If
        Next
        Return bestLap
    End Function

    ''' <summary>Builds a reference from the recorded samples of a completed lap
    ''' (laps(lapIndex).start..laps(lapIndex+1).start); Nothing when the lap has
    ''' no usable GPS.</summary>
    Public Shared Function FromLap(data As TelemetryData, lapIndex As Integer, label As String, description As String) As ReferenceLap
        If data Is Nothing OrElse Not data.IsLoaded Then Return Nothing
        Dim lapDuration As Double? = data.GetLapDuration(lapIndex)
        If Not lapDuration.HasValue Then Return Nothing

        Dim period As Double = data.SamplePeriodSeconds
        Dim firstIndex As Integer = Math.Max(0, CInt(Math.Floor(data.LapStarts(lapIndex) / period)))
        ' This reads LapStarts(lapIndex + 1), so lapIndex must be below LapStarts.Count - 1.
        ' Ceiling takes one sample at or past the lap end.
        Dim lastIndex As Integer = Math.Min(data.Samples.Length - 1, CInt(Math.Ceiling(data.LapStarts(lapIndex + 1) / period)))

        ' The first usable fix anchors the projection.
        Dim firstLat As Double = 0
        Dim firstLon As Double = 0
        For i As Integer = firstIndex To lastIndex
            If Math.Abs(data.Samples(i).Lat) > 0.001 AndAlso Math.Abs(data.Samples(i).Lon) > 0.001 Then
                firstLat = data.Samples(i).Lat
                firstLon = data.Samples(i).Lon
                Exit For
            End If
        Next
        ' A found fix always has both coordinates beyond 0.001, so 0,0 here means no fix was
        ' found. Passing this check also guarantees the loop below fills at least one waypoint.
        If firstLat = 0 AndAlso firstLon = 0 Then Return Nothing

        Dim reference As New ReferenceLap With {
            .Label = label,
            .Description = description,
            .LapSeconds = lapDuration.Value,
            .OriginLat = firstLat,
            .OriginLon = firstLon,
            .Source = data,
            .LapIndex = lapIndex,
            .LonScale = 111320.0 * Math.Cos(firstLat * Math.PI / 180.0)
        }

        Dim px(), py(), pt() As Double
        Dim count As Integer = 0
        For i As Integer = firstIndex To lastIndex
            Dim sample As TelemetrySample = data.Samples(i)
            If Math.Abs(sample.Lat) < 0.001 OrElse Math.Abs(sample.Lon) < 0.001 Then Continue For
            ReDim Preserve px(count), py(count), pt(count)
            reference.Project(sample.Lat, sample.Lon, px(count), py(count))
            ' Floor in firstIndex can pick a sample just before the lap start, and its time clamps
            ' to 0. With period 0.1 and a start of 12.34, index 123 lies at 12.3 s and is stored
            ' as 0.
            pt(count) = Math.Max(0, i * period - data.LapStarts(lapIndex))
            count += 1
        Next
        reference.X = px
        reference.Y = py
        reference.T = pt
        Return If(reference.IsUsable, reference, Nothing)
    End Function
End Class

''' <summary>Runs the traveller alongside a reference lap and records, lap-locally,
''' how far ahead (negative) or behind (positive) it is running at each sample, in
''' seconds. The reference can be one lap for the whole session (Compute) or, for
''' each lap, the fastest earlier lap of the session (ComputeProgressive). One value
''' per sample, NaN where no reference applies or the sample is off the reference
''' line.</summary>
Public Class DeltaTrace
    ' Max perpendicular distance (metres) for the traveller to be matched to the
    ' reference - beyond it the sample is skipped.
    Const MaxOffLineMetres As Double = 40.0
    ' How far ahead (in waypoints) the forward-moving search window looks.
    Const SearchAhead As Integer = 250

    Public Property Reference As ReferenceLap
    ' The reference used for each lap in progressive mode; Nothing otherwise.
    Public Property LapReferences As ReferenceLap()
    ' Lap-local seconds of the traveller minus the reference, indexed by sample;
    ' NaN where the lap runs off the reference (or no reference applies).
    ' Negative = running ahead.
    Public Property Values() As Single() = {}

    ''' <summary>The label of the reference used for the lap at t, falling back to
    ''' the held Reference when there are no per-lap references.</summary>
    Public Function LabelAt(data As TelemetryData, t As Double) As String
        If LapReferences Is Nothing Then Return Reference.Label
        Dim lapIndex As Integer, progress As Double
        If Not data Is Nothing AndAlso data.GetLapAt(t, lapIndex, progress) AndAlso
           lapIndex >= 0 AndAlso lapIndex < LapReferences.Length AndAlso Not LapReferences(lapIndex) Is Nothing Then
            Return LapReferences(lapIndex).Label
        End If
        ' Reached when the lap at t has no earlier lap to measure against, such as lap 1 in
        ' progressive mode.
        Return "BEST"
    End Function

    ''' <summary>Runs the traveller through the session against reference and
    ''' returns the per-sample curve.</summary>
    Public Shared Function Compute(data As TelemetryData, reference As ReferenceLap) As DeltaTrace
        If data Is Nothing OrElse Not data.IsLoaded OrElse reference Is Nothing OrElse Not reference.IsUsable Then Return Nothing

        Return New DeltaTrace With {
            .Reference = reference,
            .Values = ComputeValues(data, Function(lap) reference)
        }
    End Function

    ''' <summary>Runs the traveller through this session's laps, each against the
    ''' fastest earlier lap of the session. Nothing when no earlier lap gives a
    ''' usable reference.</summary>
    Public Shared Function ComputeProgressive(data As TelemetryData) As DeltaTrace
        If data Is Nothing OrElse Not data.IsLoaded OrElse data.LapStarts.Count < 2 Then Return Nothing

        Dim references(data.LapStarts.Count - 1) As ReferenceLap
        Dim liveBestSeconds As Double = Double.MaxValue
        Dim bestSoFar As ReferenceLap = Nothing
        Dim liveReference As ReferenceLap = Nothing
        ' references(i) holds the best of laps 1..i-1, so lap 1 gets Nothing and stays NaN, and
        ' the last lap is never a candidate. A faster lap that FromLap rejects leaves
        ' liveBestSeconds unchanged, so a slower later lap can still become the reference.
        For i As Integer = 1 To data.LapStarts.Count - 1
            If i >= 2 Then
                ' lap i-1 is complete now and may be the best so far
                Dim lapSeconds As Double? = data.GetLapDuration(i - 1)
                If lapSeconds.HasValue AndAlso lapSeconds.Value > 10 AndAlso lapSeconds.Value < liveBestSeconds Then
                    Dim lapReference As ReferenceLap = ReferenceLap.FromLap(data, i - 1, $"BEST ({i - 1})", $"Best lap so far: lap {i - 1}")
                    If Not lapReference Is Nothing Then
                        liveBestSeconds = lapSeconds.Value
                        bestSoFar = lapReference
                        liveReference = lapReference
                    End If
                End If
            End If
            references(i) = bestSoFar
        Next
        If liveReference Is Nothing Then Return Nothing

        Return New DeltaTrace With {
            .Reference = liveReference,
            .LapReferences = references,
            .Values = ComputeValues(data, Function(lap) references(lap))
        }
    End Function

    ' Each lap is sampled against referenceFor(lap) (Nothing = NaN samples; a lap
    ' is never compared with itself): each sample is matched to the nearest point
    ' in the forward-moving window of the reference and the difference to the
    ' reference's lap-local time there is written; then the lap is smoothed.
    Private Shared Function ComputeValues(data As TelemetryData, referenceFor As Func(Of Integer, ReferenceLap)) As Single()
        Dim deltas(data.Samples.Length - 1) As Single
        For i As Integer = 0 To deltas.Length - 1
            deltas(i) = Single.NaN
        Next

        Dim period As Double = data.SamplePeriodSeconds
        For lap As Integer = 1 To data.LapStarts.Count - 1
            Dim lapReference As ReferenceLap = referenceFor(lap)
            If lapReference Is Nothing OrElse Not lapReference.IsUsable Then Continue For
            ' The reference lap itself is skipped, so under Compute its own samples stay NaN.
            If ReferenceEquals(lapReference.Source, data) AndAlso lapReference.LapIndex = lap Then Continue For

            Dim referenceCount As Integer = lapReference.X.Length
            Dim lapStart As Double = data.LapStarts(lap)
            Dim lapEnd As Double = If(lap + 1 < data.LapStarts.Count, data.LapStarts(lap + 1), data.DurationSeconds)
            Dim firstSample As Integer = Math.Max(0, CInt(Math.Ceiling(lapStart / period)))
            ' The -1 drops the sample at or past the lap end: period 0.1 and lapEnd 60.0 give
            ' samples up to 599. The last lap ends at DurationSeconds.
            Dim lastSample As Integer = Math.Min(data.Samples.Length - 1, CInt(Math.Ceiling(lapEnd / period)) - 1)

            Dim segment As Integer = 0
            Dim locked As Boolean = False
            For i As Integer = firstSample To lastSample
                Dim sample As TelemetrySample = data.Samples(i)
                If Math.Abs(sample.Lat) < 0.001 OrElse Math.Abs(sample.Lon) < 0.001 Then Continue For
                Dim px As Double, py As Double
                lapReference.Project(sample.Lat, sample.Lon, px, py)

                ' Best foot of the perpendicular once the track has been seen
                ' (forward window, so a lap that crosses itself cannot jump).
                Dim windowLast As Integer = Math.Min(referenceCount - 2, If(locked, segment + SearchAhead, 500))
                Dim bestDist As Double = Double.MaxValue
                Dim bestSegment As Integer = segment
                Dim bestFraction As Double = 0
                For k As Integer = If(locked, Math.Max(0, segment - 3), 0) To windowLast
                    Dim x0 As Double = lapReference.X(k), y0 As Double = lapReference.Y(k)
                    Dim dx As Double = lapReference.X(k + 1) - x0, dy As Double = lapReference.Y(k + 1) - y0
                    Dim lenSq As Double = dx * dx + dy * dy
                    ' f is the sample's projection along the segment as a fraction of its length.
                    ' A zero-length segment (two equal waypoints) uses f = 0, its start point.
                    Dim f As Double = If(lenSq > 0.000001, ((px - x0) * dx + (py - y0) * dy) / lenSq, 0)
                    f = Math.Max(0, Math.Min(1.0, f))
                    Dim ex As Double = x0 + f * dx - px, ey As Double = y0 + f * dy - py
                    Dim distSq As Double = ex * ex + ey * ey
                    If distSq < bestDist Then
                        bestDist = distSq
                        bestSegment = k
                        bestFraction = f
                    End If
                Next
                ' A sample farther than MaxOffLineMetres from every segment in the window stays
                ' NaN and does not move the window, so the next sample searches from the last
                ' matched segment.
                If Math.Sqrt(bestDist) > MaxOffLineMetres Then Continue For
                locked = True
                segment = bestSegment

                ' Reference time is interpolated along the matched segment: T values of 30.0 and
                ' 30.2 with f = 0.5 give 30.1, and a traveller 30.4 s into its lap then scores
                ' +0.3 (behind).
                Dim referenceSeconds As Double = lapReference.T(bestSegment) + bestFraction * (lapReference.T(bestSegment + 1) - lapReference.T(bestSegment))
                deltas(i) = CSng(i * period - lapStart - referenceSeconds)
            Next

            ' Smoothing runs per lap after all its values are written, so averages never reach
            ' into a neighbouring lap.
            Smooth(deltas, firstSample, lastSample)
        Next

        Return deltas
    End Function

    ' Light centred smoothing, applied to one lap's own samples only.
    Private Shared Sub Smooth(deltas() As Single, first As Integer, last As Integer)
        ' Runs of fewer than 7 samples are left unsmoothed.
        If last - first < 6 Then Return
        ' The copy makes each average use unsmoothed neighbours, never values already overwritten
        ' in this pass.
        Dim original(last - first) As Single
        Array.Copy(deltas, first, original, 0, original.Length)
        For i As Integer = 0 To original.Length - 1
            Dim sum As Double = 0
            Dim count As Integer = 0
            ' A five-sample window, cut short at the lap ends. NaN neighbours are left out and NaN
            ' samples stay NaN. For 0.1, 0.2, NaN, 0.4, index 1 becomes (0.1 + 0.2 + 0.4) / 3 =
            ' 0.233.
            For k As Integer = Math.Max(0, i - 2) To Math.Min(original.Length - 1, i + 2)
                If Not Single.IsNaN(original(k)) Then
                    sum += original(k)
                    count += 1
                End If
            Next
            If count > 0 AndAlso Not Single.IsNaN(original(i)) Then deltas(first + i) = CSng(sum / count)
        Next
    End Sub

    ''' <summary>The delta at time t, or Nothing outside the compared field (no
    ''' reference was available, or the lap runs off it there).</summary>
    Public Function GetAt(t As Double, period As Double) As Double?
        If t < 0 Then Return Nothing
        ' CInt rounds to the nearest index, so 12.6 becomes 13. period must be the
        ' SamplePeriodSeconds the values were computed with, since Values holds one entry per
        ' sample.
        Dim index As Integer = CInt(t / period)
        If index < 0 OrElse index >= Values.Length Then Return Nothing
        Dim v As Single = Values(index)
        Return If(Single.IsNaN(v), CType(Nothing, Double?), CDbl(v))
    End Function
End Class
