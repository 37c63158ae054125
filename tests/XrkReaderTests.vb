Imports Xunit

Public Class XrkReaderTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance creates its own uniquely named temp folder when the field initialises, so
    ''' test runs don't share files, and Dispose deletes the folder recursively.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "talvalin_xrk_" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A failed delete, such as a file still held open, is swallowed so that cleanup never
        ' fails a test.
        Try : Directory.Delete(dir, True) : Catch : End Try
    End Sub

    ''' <summary>A 120 s stand-in session (format in stubs/xrk/xrkstub.c), channels sampled every 5 s.</summary>
    Private Function WriteSession() As String
        Dim lines As New List(Of String) From {
            "XRK STAND-IN", "vehicle: Kart 7", "track: Lakeside", "racer: Ann", "championship: Club Cup",
            "session: Race", "date: 2024-05-18 14:03:27", "laps: 0 30 70 110"}
        ' Each header is name|unit|group, and each channel gets 25 samples at t = 0, 5, …, 120;
        ' Throttle Pos rises from 0 to 1, while TPS Target stays at 80.
        Dim channels As (Head As String, Value As Func(Of Integer, Double))() = {
            ("GPS Speed|m/s|gps", Function(t) t / 5), ("RPM|rpm|main", Function(t) 3000 + 50 * t),
            ("TPS Target|%|main", Function(t) 80), ("Throttle Pos|%|main", Function(t) t / 120),
            ("Gear||main", Function(t) 3)}
        For Each c In channels
            lines.Add("channel: " & c.Head)
            For t = 0 To 120 Step 5
                ' Invariant formatting keeps a period as the decimal point on any culture, so
                ' 60/120 is written as 0.5.
                lines.Add(FormattableString.Invariant($"{t} {c.Value(t)}"))
            Next
        Next
        Return WriteFile(lines)
    End Function

    Private Function WriteFile(lines As IEnumerable(Of String)) As String
        ' A fresh GUID name on each call lets one test write several files without clashes.
        Dim session = Path.Combine(dir, Guid.NewGuid().ToString("N") & ".xrk")
        File.WriteAllLines(session, lines)
        Return session
    End Function

    <Fact>
    Public Sub ReadSessionInfo_ReadsNamesStartLapsAndCrossings()
        Dim info = XrkReader.ReadSessionInfo(WriteSession())
        Assert.Equal({"Lakeside", "Kart 7", "Ann", "Club Cup", "Race", "XRK"},
                     {info.Track, info.Vehicle, info.Racer, info.Championship, info.SessionType, info.SourceKind})
        Assert.Equal(New DateTime(2024, 5, 18, 14, 3, 27), info.StartTime)
        Assert.True(info.StartTimeHasSeconds)
        Assert.Equal(120.0, info.DurationSeconds)
        ' The lap starts 0, 30, 70 and 110, closed by the 120 s end, give durations of 30, 40, 40
        ' and 10.
        Assert.Equal({30.0, 40.0, 40.0, 10.0}, info.Laps.Select(Function(l) l.DurationSeconds))
        ' Lap 0 is the out-lap: its start is no crossing.
        Assert.Equal({30.0, 70.0, 110.0}, info.Crossings)
    End Sub

    <Fact>
    Public Sub ReadTelemetry_ResamplesTo20HzAndFollowsMapping()
        Dim session = WriteSession()
        Dim auto = XrkReader.ReadTelemetry(session)
        ' 120 s at 20 Hz is 2400 steps, plus the sample at 0, which makes 2401; index 1200 is
        ' therefore t = 60.
        Assert.Equal(2401, auto.Samples.Length)
        Assert.Equal(60.0, auto.Samples(1200).Time, 6)
        ' At t = 60, GPS speed is 60/5 = 12 m/s, and 12 × 3.6 = 43.2, so speed is expected in
        ' km/h; RPM is 3000 + 50×60 = 6000.
        Assert.Equal(43.2, auto.Samples(1200).Speed, 6)
        Assert.Equal(6000, auto.Samples(1200).RPM)
        ' "TPS Target" is passed over; the 0-1 throttle is scaled to percent.
        Assert.Equal("Throttle Pos", auto.ThrottleChannel)
        Assert.Equal(50.0, auto.Samples(1200).Throttle, 6)
        Assert.Equal(3, auto.Samples(1200).Gear)

        ' Throttle is taken from the constant-80 channel, gear is switched off and RPM is kept as
        ' an extra, yet the automatically chosen throttle name is still reported.
        Dim mapped = XrkReader.ReadTelemetry(session, New ChannelMapping With {
            .Throttle = "TPS Target", .Gear = ChannelMapping.None, .Extras = New List(Of String) From {"RPM"}})
        Assert.Equal(80.0, mapped.Samples(1200).Throttle, 6)
        Assert.Equal("Throttle Pos", mapped.AutoThrottleChannel)
        Assert.False(mapped.HasGear)
        Assert.Equal("RPM", mapped.Extras.Single().Name)
    End Sub

    <Fact>
    Public Sub ReadSessionInfo_RefusedFileGivesNothingAndTheReason()
        ' A two-line CSV isn't in the session format written above, so the reader returns Nothing
        ' and leaves its reason in the shared LastError.
        Assert.Null(XrkReader.ReadSessionInfo(WriteFile({"Time,Speed", "0,1"})))
        Assert.Contains("not a stand-in session file", XrkReader.LastError)
    End Sub
End Class
