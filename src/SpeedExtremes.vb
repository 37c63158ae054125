Imports System.Runtime.CompilerServices

' Finds the speed 'swings' in a ride - the biggest drops away from the local
' peaks and the biggest climbs back from the local lows - for every speed-area
' camera. "The biggest speed" is the peak a swing leaves behind and "the
' lowest speed" is the low the next one climbs out of, so a camera names only
' genuine speed changes rather than every bump in the reading.
'
' Judging the swings at every refresh graded the same samples over and over,
' so this judges them once per ride with a single forward scan. The finished
' markers are cached per ride - two parallel sorted series of times and speeds
' that a camera reads back with one binary search.
Friend NotInheritable Class SpeedExtremes
    ' The smallest change in speed that counts as a swing.
    Private Const MinSwingKmh As Double = 6
    ' Past the floor, a swing has to be this share of the ride's top speed
    ' before it names a lowest speed. That shuts out the small bumps a slow
    ' stretch full of gentle reversals would otherwise mark.
    Private Const SwingFraction As Double = 0.08
    ' Two markers inside this many seconds are just one event seen twice, not
    ' drift in the reading.
    Private Const SeriesGapSeconds As Double = 4
    ' The markers for one ride. Each extreme keeps only a time and the speed it
    ' held, so the series is two parallel pairs of sorted arrays - times and
    ' speeds - which a camera reads back with one binary search.
    Private ReadOnly source As TelemetrySample()
    ''' <summary>
    ''' The arrays start empty, so when Build returns early At reports Nothing for both sides.
    ''' </summary>
    Private minTimes As Double() = Array.Empty(Of Double)()
    Private minHeld As Double() = Array.Empty(Of Double)()
    Private maxTimes As Double() = Array.Empty(Of Double)()
    Private maxValues As Double() = Array.Empty(Of Double)()

    ''' <summary>
    ''' Keyed weakly on the ride, so a cached entry goes away with its TelemetryData and never keeps
    ''' a closed ride alive.
    ''' </summary>
    Private Shared ReadOnly Cache As New ConditionalWeakTable(Of TelemetryData, SpeedExtremes)

    Private Sub New(samples As TelemetrySample())
        source = samples
        Build(samples)
    End Sub

    ' The swing markers for the loaded ride, built once the first time any
    ' camera needs them; Nothing while no ride is open.
    Friend Shared Function ForData(data As TelemetryData) As SpeedExtremes
        If data Is Nothing OrElse Not data.IsLoaded Then Return Nothing

        Dim found As SpeedExtremes = Nothing
        ' Compares the Samples array by reference, so reloading the same TelemetryData with a new
        ' array rebuilds the markers, while edits made inside the same array do not.
        If Cache.TryGetValue(data, found) AndAlso found.source Is data.Samples Then
            Return found
        End If
        found = New SpeedExtremes(data.Samples)
        ' Remove comes first because ConditionalWeakTable.Add throws when the key is already
        ' present.
        Cache.Remove(data)
        Cache.Add(data, found)
        Return found
    End Function

    ' The last lowest speed and the last peak marked at or before t - each
    ' Nothing until the ride has made its first swing of that kind at or
    ' before t. Each side is one binary search.
    Friend Sub At(t As Double, ByRef lowest As Double?, ByRef highest As Double?)
        lowest = Nothing
        highest = Nothing
        Dim i = LastAtOrBefore(minTimes, t)
        If i >= 0 Then lowest = minHeld(i)
        i = LastAtOrBefore(maxTimes, t)
        If i >= 0 Then highest = maxValues(i)
    End Sub

    ' The index of the last entry in an ascending series at or before t, or -1.
    Private Shared Function LastAtOrBefore(times As Double(), t As Double) As Integer
        Dim i = Array.BinarySearch(times, t)
        ' A miss returns the complement of the next larger index. With times {1, 5, 9} and t = 6
        ' that gives 2, minus 1 = 1, the entry at 5; t = 0 gives -1.
        Return If(i < 0, (Not i) - 1, i)
    End Function

    ' The one forward scan. Each time the speed turns by a full swing it
    ' records a marker - the value the reversal fixed - and then follows the
    ' speed in the new direction.
    Private Sub Build(samples As TelemetrySample())
        If samples Is Nothing OrElse samples.Length < 2 Then Return

        Dim peak = 0.0
        For Each s In samples
            peak = Math.Max(peak, s.Speed)
        Next
        ' With a top speed of 120 km/h the threshold is 0.08 × 120 = 9.6; at 50 km/h 0.08 × 50 =
        ' 4, so the 6 km/h floor applies.
        Dim threshold = Math.Max(MinSwingKmh, SwingFraction * peak)

        ' A confirmed swing: the moment the climb or fall opened, the reading it
        ' held, and whether it was a low (False) or a peak (True).
        Dim swings As New List(Of Extreme)()
        ' Until the first swing, both the running high and the running low are tracked, because
        ' the direction is not known yet.
        Dim runMax = samples(0).Speed, runMaxTime = samples(0).Time
        Dim runMin = runMax, runMinTime = runMaxTime
        Dim dir = 0 ' 0 undecided, 1 climbing, -1 falling
        For i = 1 To samples.Length - 1
            Dim speed = samples(i).Speed
            Dim t = samples(i).Time
            Select Case dir
                Case 0
                    If speed > runMax Then runMax = speed : runMaxTime = t
                    If speed < runMin Then runMin = speed : runMinTime = t
                    If speed - runMin >= threshold Then
                        ' A marker carries the time of the extreme, not the time the swing was
                        ' confirmed. At can therefore report it for times just before the sample
                        ' that confirmed it.
                        swings.Add(New Extreme With {.Time = runMinTime, .Value = runMin, .IsHigh = False})
                        ' After a confirmed low, the running high restarts from the confirming
                        ' sample.
                        dir = 1 : runMax = speed : runMaxTime = t
                    ElseIf runMax - speed >= threshold Then
                        swings.Add(New Extreme With {.Time = runMaxTime, .Value = runMax, .IsHigh = True})
                        dir = -1 : runMin = speed : runMinTime = t
                    End If
                Case 1 ' climbing: track the surge until it clears a swing
                    If speed > runMax Then
                        runMax = speed : runMaxTime = t
                    ElseIf runMax - speed >= threshold Then
                        swings.Add(New Extreme With {.Time = runMaxTime, .Value = runMax, .IsHigh = True})
                        dir = -1 : runMin = speed : runMinTime = t
                    End If
                Case Else ' falling: track the dip back up until it clears a swing
                    If speed < runMin Then
                        runMin = speed : runMinTime = t
                    ElseIf speed - runMin >= threshold Then
                        swings.Add(New Extreme With {.Time = runMinTime, .Value = runMin, .IsHigh = False})
                        dir = 1 : runMax = speed : runMaxTime = t
                    End If
            End Select
        Next

        Dim minT As New List(Of Double)()
        Dim minH As New List(Of Double)()

        ' Lows closer together than SeriesGapSeconds are one event: the later
        ' one holds the lower of the two readings.
        For Each e In swings
            If Not e.IsHigh Then
                Dim count = minT.Count
                ' Lows at 10 s (40) and 12 s (45) keep both times, but the one at 12 s holds 40.
                ' Each low is compared only with the one before it, so a chain of close lows can
                ' carry one reading across more than 4 s.
                If count > 0 AndAlso e.Time - minT(count - 1) < SeriesGapSeconds Then
                    minH.Add(Math.Min(minH(count - 1), e.Value))
                Else
                    minH.Add(e.Value)
                End If
                minT.Add(e.Time)
            End If
        Next

        Dim maxT As New List(Of Double)()
        Dim maxV As New List(Of Double)()

        ' A peak whose neighbouring swings lie closer together than
        ' SeriesGapSeconds is a bump, not a swing; peaks at either end stay.
        For i = 0 To swings.Count - 1
            If swings(i).IsHigh Then
                Dim hasBefore = i > 0
                Dim hasAfter = i < swings.Count - 1
                Dim keep = True
                If hasBefore Then
                    If hasAfter Then
                        ' A low at 10 s, a peak at 11 s and a low at 13 s span 3 s, so that peak
                        ' is dropped.
                        keep = swings(i + 1).Time - swings(i - 1).Time >= SeriesGapSeconds
                    End If
                End If
                If keep Then
                    maxT.Add(swings(i).Time)
                    maxV.Add(swings(i).Value)
                End If
            End If
        Next

        ' At searches these with BinarySearch, so each series has to stay ascending; the forward
        ' scan adds markers in sample order.
        minTimes = minT.ToArray()
        minHeld = minH.ToArray()
        maxTimes = maxT.ToArray()
        maxValues = maxV.ToArray()
    End Sub

    Private Structure Extreme
        Public Time As Double
        Public Value As Double
        Public IsHigh As Boolean
    End Structure
End Class
