Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>The Sync Assistant's sums: line crossings, typed positions, the engine stop and the saved lines.</summary>
<Collection("Local app data")>
Public Class AssistTests
    ' A 500 m circle driven anticlockwise at 25 m/s (20 s laps), sampled at 20 Hz. It starts a quarter
    ' lap before the line, which is the circle's east point, so the line is crossed at 5, 25, 45 ... s.
    Private Const Lat0 As Double = 52.0, Lon0 As Double = -1.0, Radius As Double = 500 / (2 * Math.PI)

    Private Shared Function Place(angle As Double) As (Double, Double)
        Return (Lat0 + Radius * Math.Sin(angle) / 6371000.0 * 180 / Math.PI,
                Lon0 + Radius * Math.Cos(angle) / (6371000.0 * Math.Cos(Lat0 * Math.PI / 180)) * 180 / Math.PI)
    End Function

    Private Shared Function Lapped(seconds As Double) As TelemetryData
        Dim samples(CInt(seconds * 20)) As TelemetrySample
        For i = 0 To samples.Length - 1
            Dim p = Place(-Math.PI / 2 + 25 * i / 20.0 / Radius)
            samples(i) = New TelemetrySample With {.Time = i / 20.0, .Speed = 90, .Lat = p.Item1, .Lon = p.Item2}
        Next
        Return New TelemetryData With {.Samples = samples, .SamplePeriodSeconds = 0.05, .DurationSeconds = seconds}
    End Function

    <Fact>
    Public Sub FindGivesEachLapsCrossing()
        Dim line = Place(0)
        Dim times = LineCrossings.Find(Lapped(70), line.Item1, line.Item2).Select(Function(c) Math.Round(c.Time, 1))
        Assert.Equal({5.0, 25.0, 45.0, 65.0}, times)
        ' A point beside the track is crossed by no line within reach.
        Dim aside = Place(Math.PI)
        Assert.Empty(LineCrossings.Find(Lapped(70), aside.Item1 + 0.001, aside.Item2))
    End Sub

    <Fact>
    Public Sub HeadingAtIsTheDirectionOfTravel()
        ' At the circle's north point an anticlockwise lap heads west.
        Dim north = Place(Math.PI / 2)
        Assert.InRange(LineCrossings.HeadingAt(Lapped(30), north.Item1, north.Item2), 268, 272)
    End Sub

    <Fact>
    Public Sub TryParseTypedReadsPositionsOnly()
        Dim lat, lon As Double
        Assert.True(LineCrossings.TryParseTyped("52.0012345° N, 1.0054321° W", lat, lon))
        Assert.Equal({52.0012345, -1.0054321}, {lat, lon})
        Assert.False(LineCrossings.TryParseTyped("by the pit wall", lat, lon))
        Assert.False(LineCrossings.TryParseTyped("95.1234, 10.1234", lat, lon))
    End Sub

    <Fact>
    Public Async Function FindAsyncMatchesTheEngineStop() As Task
        ' The engine note follows the RPM (60 Hz at 3600 rpm, swinging by 900 rpm every 7 s) and stops
        ' with it at 40 s of the log; the recording starts 16.5 s into the log.
        Const offset As Double = -16.5, stopAt As Double = 40
        Dim clip = Path.Combine(Path.GetTempPath(), "talvalin_engine_" & Guid.NewGuid().ToString("N") & ".wav")
        Dim w = 2 * Math.PI
        Dim tone = String.Format(Globalization.CultureInfo.InvariantCulture,
            "aevalsrc='if(lt(t,{0}),0.6*sin({1}*(60*(t+{2})-15*7/{1}*cos({1}*(t+{2})/7))),0)':s=8000:d=30", stopAt + offset, w, -offset)
        Using ff = Process.Start(New ProcessStartInfo("ffmpeg", $"-y -loglevel error -f lavfi -i ""{tone}"" ""{clip}""") With {.UseShellExecute = False})
            ff.WaitForExit()
        End Using
        Try
            Dim times = Enumerable.Range(0, 1000).Select(Function(i) i / 20.0).ToArray()
            Dim rpm = times.Select(Function(t) If(t < stopAt, 3600 + 900 * Math.Sin(w * t / 7), 0)).ToArray()
            Dim found = Await EngineStopSync.FindAsync("ffmpeg", clip, 30, times, rpm, Nothing, CancellationToken.None)
            Assert.InRange(found.OffsetSeconds, offset - 0.1, offset + 0.1)
        Finally
            File.Delete(clip)
        End Try
    End Function

    <Fact>
    Public Sub StartFinishStoreFindsTheSavedLineOnItsTrack()
        ' The store lives under the local app data folder, moved to a scratch folder for this test.
        Dim scratch = Path.Combine(Path.GetTempPath(), "talvalin_lines_" & Guid.NewGuid().ToString("N"))
        Dim before = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", scratch)
        Try
            Dim line = Place(0)
            StartFinishStore.Save(New StartFinishPoint With {.Track = "Loop", .Lat = line.Item1, .Lon = line.Item2})
            Dim found = StartFinishStore.FindFor(Lapped(30))
            Assert.Equal({line.Item1, line.Item2}, {found.Lat, found.Lon})
            ' A session elsewhere has no saved line.
            Dim far = Lapped(30)
            far.Samples = far.Samples.Select(Function(s) New TelemetrySample With {.Lat = s.Lat + 1, .Lon = s.Lon}).ToArray()
            Assert.Null(StartFinishStore.FindFor(far))
            ' Lines saved without a track name are kept apart by distance alone.
            StartFinishStore.Save(New StartFinishPoint With {.Lat = line.Item1, .Lon = line.Item2})
            StartFinishStore.Save(New StartFinishPoint With {.Lat = line.Item1 + 1, .Lon = line.Item2})
            Assert.NotNull(StartFinishStore.FindFor(Lapped(30)))
            ' A store that can't be read is not written over.
            Dim store = Path.Combine(scratch, "TalvaLin", "StartFinishLines.json")
            File.WriteAllText(store, "[{""Track"": ""Loop"", ""Lat"": 52.0")
            Assert.ThrowsAny(Of Exception)(Sub() StartFinishStore.Save(New StartFinishPoint With {.Track = "Other", .Lat = 10, .Lon = 10}))
            Assert.Equal("[{""Track"": ""Loop"", ""Lat"": 52.0", File.ReadAllText(store))
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", before)
            Try : Directory.Delete(scratch, True) : Catch : End Try
        End Try
    End Sub
End Class

''' <summary>Tests that move the local app data folder run alone.</summary>
<CollectionDefinition("Local app data", DisableParallelization:=True)>
Public Class LocalAppDataCollection
End Class
