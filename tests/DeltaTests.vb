Imports Xunit

''' <summary>
''' Lap n runs from Starts(n) to Starts(n + 1), and the last lap runs to the session's end. In a 170
''' s session the times 30, 68 and 108 s therefore lie halfway round laps 1, 2 and 3, and most
''' deltas below are read there.
''' </summary>
Public Class DeltaTests
    ' Laps 1-3 last 40, 36 and 44 s; lap 0 is a 10 s run-up and lap 4 is left open.
    Private Shared ReadOnly Starts As Double() = {0, 10, 50, 86, 130}

    ' A 100 m circle driven at an even pace within each lap, sampled at 10 Hz.
    Private Shared Function Session(starts As Double(), duration As Double) As TelemetryData
        Dim data As New TelemetryData With {.SamplePeriodSeconds = 0.1, .DurationSeconds = duration, .LapStarts = starts.ToList()}
        ' CInt rounds to the nearest whole number, so 170 / 0.1 still gives 1700 samples if the
        ' division lands a hair under 1700.
        Dim samples(CInt(duration / 0.1) - 1) As TelemetrySample
        For i As Integer = 0 To samples.Length - 1
            Dim t As Double = i * 0.1
            ' The small tolerance puts a sample whose time i * 0.1 falls just under a lap start,
            ' such as 49.999999 for 50, into the new lap rather than the old one.
            Dim lap As Integer = Array.FindLastIndex(starts, Function(s) s <= t + 0.000001)
            Dim lapEnd As Double = If(lap + 1 < starts.Length, starts(lap + 1), duration)
            ' The angle runs from 0 at the lap's start to 2π at its end. Each lap is then one full
            ' turn at a constant speed, and every lap begins at the same point.
            Dim a As Double = 2 * Math.PI * (t - starts(lap)) / (lapEnd - starts(lap))
            samples(i).Time = t
            ' Both coordinates turn offsets on a 100 m radius into degrees. The longitude divides
            ' by the cosine of 50°, the circle's latitude, so the path stays round on the ground.
            samples(i).Lat = 50 + 100 * Math.Sin(a) / 110540.0
            samples(i).Lon = 10 + 100 * (1 - Math.Cos(a)) / (111320.0 * Math.Cos(50 * Math.PI / 180))
        Next
        data.Samples = samples
        Return data
    End Function

    ' Halfway round a lap of d seconds against a reference of r seconds the delta is (d - r) / 2.
    Private Shared Sub AssertDelta(trace As DeltaTrace, t As Double, expected As Double)
        Dim v As Double? = trace.GetAt(t, 0.1)
        Assert.True(v.HasValue, $"no delta at {t}")
        Assert.InRange(v.Value, expected - 0.15, expected + 0.15)
    End Sub

    <Fact>
    Public Sub FastestLapIsTheDefaultReference()
        Dim data = Session(Starts, 170)
        Dim trace = DeltaCalculator.CalculateDelta(data, 0, 0, Nothing)
        Assert.Equal("BEST", trace.LabelAt(data, 108))
        ' Lap 3 (44 s) is compared with lap 2 (36 s), the fastest: (44 - 36) / 2 = 4. The 10 s lap
        ' 0 is not taken as the fastest.
        AssertDelta(trace, 108, 4)
        ' The reference lap itself is not compared.
        Assert.Null(trace.GetAt(68, 0.1))
    End Sub

    <Fact>
    Public Sub ChosenLapOfThisSession()
        Dim data = Session(Starts, 170)
        Dim trace = DeltaCalculator.CalculateDelta(data, 1, 1, Nothing)
        Assert.Equal("LAP 1", trace.LabelAt(data, 108))
        ' Halfway round lap 2 (36 s) against lap 1 (40 s) gives (36 - 40) / 2 = -2. Halfway round
        ' lap 3 gives (44 - 40) / 2 = 2.
        AssertDelta(trace, 68, -2)
        AssertDelta(trace, 108, 2)
    End Sub

    <Fact>
    Public Sub LapOfAnotherSession()
        Dim data = Session(Starts, 170)
        ' In the other session lap 1 runs from 10 to 40 s, a 30 s reference. Halfway round lap 1
        ' here (40 s) that gives 5, and halfway round lap 3 (44 s) it gives 7.
        Dim other = Session({0, 10, 40, 80}, 100)
        Dim trace = DeltaCalculator.CalculateDelta(data, 2, 1, other)
        Assert.Equal("REF LAP 1", trace.LabelAt(data, 108))
        AssertDelta(trace, 30, 5)
        AssertDelta(trace, 108, 7)
    End Sub

    <Fact>
    Public Sub MissingOtherSessionFallsBackToFastestLap()
        Dim data = Session(Starts, 170)
        ' Mode 2 with no other session gives the same reference, label and delta as mode 0.
        Dim trace = DeltaCalculator.CalculateDelta(data, 2, 1, Nothing)
        Assert.Equal("BEST", trace.LabelAt(data, 108))
        AssertDelta(trace, 108, 4)
    End Sub

    <Fact>
    Public Sub ProgressiveUsesTheBestEarlierLap()
        Dim data = Session(Starts, 170)
        Dim trace = DeltaCalculator.CalculateDelta(data, 3, 0, Nothing)
        ' Lap 1 has no earlier lap to compare with, so it has no delta.
        Assert.Null(trace.GetAt(30, 0.1))
        ' Lap 2 is measured against lap 1, the only earlier lap: (36 - 40) / 2 = -2. Lap 3 is
        ' measured against lap 2, the better of laps 1 and 2, and the label names that lap.
        AssertDelta(trace, 68, -2)
        Assert.Equal("BEST (2)", trace.LabelAt(data, 108))
        AssertDelta(trace, 108, 4)
    End Sub
End Class

Public Class RecordingTimeTests
    <Fact>
    Public Sub SavedThenEmbeddedThenFileNameThenModifiedLessLength()
        Dim embedded As New DateTime(2024, 5, 18, 8, 0, 0, DateTimeKind.Utc)
        ' The readings come back in order of source, not of time. First comes the saved time, then
        ' the embedded UTC time turned into local time, then the stamp in the file name. Last is
        ' the modified time less the clip's length: 11:00 less 600 s gives 10:50.
        Dim times = RecordingTime.Likeliest(New DateTime(2024, 5, 18, 9, 0, 0), embedded, "/videos/VID_20240518_101500.mp4",
                                            New DateTime(2024, 5, 18, 11, 0, 0), 600).Select(Function(r) r.Time).ToList()
        Assert.Equal({New DateTime(2024, 5, 18, 9, 0, 0), embedded.ToLocalTime(), New DateTime(2024, 5, 18, 10, 15, 0),
                      New DateTime(2024, 5, 18, 10, 50, 0)}, times)
        Assert.Equal(DateTimeKind.Local, times(1).Kind)
    End Sub

    <Fact>
    Public Sub MissingSourcesAndImpossibleNameStampsAddNothing()
        ' There is no saved or embedded time, and the name's month 13 and hour 25 cannot form a
        ' time. Only the modified time less 60 s is left, giving 10:59.
        Dim readings = RecordingTime.Likeliest(Nothing, Nothing, "/videos/clip_20241399_250000.mp4", New DateTime(2024, 5, 18, 11, 0, 0), 60)
        Assert.Equal({New DateTime(2024, 5, 18, 10, 59, 0)}, readings.Select(Function(r) r.Time))
    End Sub
End Class
