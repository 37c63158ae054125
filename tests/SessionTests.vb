Imports System.Globalization
Imports System.IO
Imports Xunit

''' <summary>Race Studio sessions in a data folder: CSV preambles and the finders over them.</summary>
<Collection("Local app data")>
Public Class SessionTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh root. The folder exists only once Folder creates something
    ''' under it, and Dispose ignores the case where it was never made.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "talvalin_sessions_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly start As Date = #2024-05-18 10:00:00#

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : Directory.Delete(root, True) : Catch : End Try
    End Sub

    ' Race Studio files sessions under track, then date.
    Private Function Folder(track As String, at As Date) As String
        ' The path is root, then the track, then the date as yyyy-MM-dd.
        Return Directory.CreateDirectory(Path.Combine(root, track, at.ToString("yyyy-MM-dd"))).FullName
    End Function

    ' A Race Studio 2 style export; the last beacon marker is the session's end.
    Private Sub WriteCsv(track As String, name As String, at As Date, ParamArray markers As Double())
        Dim inv = CultureInfo.InvariantCulture
        ' The Date and Time rows use invariant long-date and 12-hour formats. Duration and the
        ' last Beacon Markers entry are both the last marker. One row of zeros follows the units
        ' row.
        File.WriteAllLines(Path.Combine(Folder(track, at), name & ".csv"), {
            """Format"",""AiM CSV File""", $"""Venue"",""{track}""", """Vehicle"",""Miata""", """User"",""Harper""",
            $"""Date"",""{at.ToString("dddd, MMMM d, yyyy", inv)}""", $"""Time"",""{at.ToString("h:mm:ss tt", inv)}""",
            $"""Duration"",""{markers.Last().ToString(inv)}""", """Beacon Markers""" & String.Concat(markers.Select(Function(m) $",""{m.ToString(inv)}""")),
            "", """Time"",""GPS Speed"",""RPM"",""GPS LatAcc""", """s"",""km/h"",""rpm"",""g""", "0,0,0,0"})
    End Sub

    ' The AiM stand-in's session format (stubs/xrk/xrkstub.c).
    Private Sub WriteXrk(track As String, name As String, at As Date)
        File.WriteAllLines(Path.Combine(Folder(track, at), name & ".xrk"), {"XRK STAND-IN", "track: " & track, "vehicle: Miata",
            "racer: Harper", "date: " & at.ToString("yyyy-MM-dd HH:mm:ss"), "laps: 0 61 122", "channel: RPM|rpm|main", "0 4000", "300 4100"})
    End Sub

    Private Shared Function Names(found As IEnumerable(Of SessionInfo)) As String()
        Return found.Select(Function(s) Path.GetFileName(s.SourcePath)).ToArray()
    End Function

    <Fact>
    Public Sub ReadSessionInfo_ReadsRaceStudio3Preamble()
        Dim f = Path.Combine(Folder("Sonoma", start), "s.csv")
        File.WriteAllLines(f, {"""Format"",""AiM CSV File""", """Session"",""Sonoma""", """Vehicle"",""Miata""", """Racer"",""Harper""",
            """Championship"",""Club""", """Date"",""Sunday, August 2, 2026""", """Time"",""6:22 PM""", """Sample Rate"",""20""",
            """Duration"",""300.5""", """Beacon Markers"",""61.8"",""122.2"",""300.5""", "",
            """Time"",""GPS Speed"",""RPM"",""GPS LatAcc""", """s"",""km/h"",""rpm"",""g""", "0,0,0,0"})
        Dim s = CsvSessionReader.ReadSessionInfo(f)
        Assert.Equal({"Sonoma", "Miata", "Harper", "Club"}, {s.Track, s.Vehicle, s.Racer, s.Championship})
        ' "6:22 PM" has no seconds and is read as 18:22.
        Assert.Equal(#2026-08-02 18:22:00#, s.StartTime)
        Assert.Equal(300.5, s.DurationSeconds)
        ' The last marker is the session's end, so only the first two markers are crossings.
        Assert.Equal({61.8, 122.2}, s.Crossings)
        ' The laps run from 0 to the first crossing, then between crossings, then from the last
        ' crossing to the end. That gives 61.8, then 122.2 - 61.8 = 60.4, then 300.5 - 122.2 =
        ' 178.3.
        Assert.Equal({61.8, 60.4, 178.3}, s.Laps.Select(Function(l) Math.Round(l.DurationSeconds, 3)))
    End Sub

    <Fact>
    Public Sub ReadSessionInfo_ReturnsNothingForAFileThatIsNoExport()
        Dim f = Path.Combine(Folder("Sonoma", start), "notes.csv")
        File.WriteAllLines(f, {"""Time"",""Driver""", "6:22 PM,Harper"})
        ' A CSV without the export preamble gives Nothing. So does a missing file, with no
        ' exception.
        Assert.Null(CsvSessionReader.ReadSessionInfo(f))
        Assert.Null(CsvSessionReader.ReadSessionInfo(f & ".missing"))
    End Sub

    <Fact>
    Public Sub Find_CsvStartingAtAnotherTimeVetoesItsXrk()
        WriteXrk("Sonoma", "a", start)
        ' a.csv has the same name as a.xrk but starts two hours later. b.xrk starts 2 minutes
        ' after the title's start and is the only match.
        WriteCsv("Sonoma", "a", start.AddHours(2), 61, 300)
        WriteXrk("Sonoma", "b", start.AddMinutes(2))
        Dim found = New SessionFinder(Nothing, root).Find(New Rs3SessionTitle With {.Track = "Sonoma", .Vehicle = "Miata", .Start = start})
        Assert.Equal({"b.xrk"}, Names(found.Select(Function(m) m.Info)))
    End Sub

    <Fact>
    Public Sub FindByTime_FindsASessionAnHourOffOnlyThroughATimeZoneShift()
        WriteCsv("Sonoma", "race", start, 61, 122, 600)
        Dim finder As New SessionFinder(Nothing, root)
        Dim video = {start.AddMinutes(62)}
        ' The session runs from 10:00 to 10:10, and the video is at 11:02. With no shifts nothing
        ' matches. One of the ±60 minute shifts lines the session up with 11:00 to 11:10, which
        ' holds 11:02.
        Assert.Empty(finder.FindByTime(video, TimeSpan.FromMinutes(5), TimeSpan.FromMinutes(2), Nothing))
        Assert.Equal({"race.csv"}, Names(finder.FindByTime(video, TimeSpan.FromMinutes(5), TimeSpan.FromMinutes(2), {-60, 60})))
    End Sub

    <Fact>
    Public Sub FindAtTrack_ListsSessionsWithCrossingsNewestFirst()
        WriteCsv("Sonoma", "morning", start, 61, 600)
        WriteCsv("Sonoma", "afternoon", start.AddHours(4), 61, 600)
        ' With only its end marker, the paddock session has no crossings and is left out. The race
        ' session is at another track.
        WriteCsv("Sonoma", "paddock", start.AddHours(6), 600)
        WriteCsv("Thunderhill", "race", start, 61, 600)
        Dim found = New SessionFinder(Nothing, root).FindAtTrack(New Rs3SessionTitle With {.Track = "Sonoma", .Start = start}, 10)
        ' Newest first puts the afternoon session, four hours later, ahead of the morning one.
        Assert.Equal({"afternoon.csv", "morning.csv"}, Names(found))
    End Sub

    <Fact>
    Public Sub Search_KeepsFilesWhosePathHasEveryWord()
        WriteCsv("Sonoma", "race", start, 61, 600)
        WriteCsv("Thunderhill", "race", start, 61, 600)
        WriteCsv("Thunderhill", "practice", start, 61, 600)
        ' Matching ignores case. Only the race file under the second track has both words in its
        ' path.
        Assert.Equal({"Thunderhill"}, New SessionFinder(Nothing, root).Search("thunderhill race", 10).Select(Function(s) s.Track))
    End Sub

    ''' <summary>Holds what an Await hands back until the test runs it.</summary>
    Private Class HeldContext
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' Post queues each callback instead of running it, so the test chooses when, and on which
        ''' thread, the queued continuations run.
        ''' </summary>
        Public ReadOnly Held As New Concurrent.ConcurrentQueue(Of Action)
        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            Held.Enqueue(Sub() d(state))
        End Sub
    End Class

    <Fact>
    Public Sub PickSession_EnterInTheSearchBoxSearchesAndEndsOnTheCount()
        WriteCsv("Monza", "race", start, 61, 600)
        Dim finder As New SessionFinder(Nothing, root)
        Dim searched As New Concurrent.ConcurrentQueue(Of String)
        Dim loader As frmPickSession.SessionLoader =
            Function(query, maxResults, report, token)
                ' Each query is recorded, so the test can check that Enter started a search.
                searched.Enqueue(query)
                Return finder.Search(query, maxResults, report, token)
            End Function
        Dim before = Threading.SynchronizationContext.Current
        Using picker As New frmPickSession(Nothing, "", loader, Nothing)
            picker.Show()
            Dim box = picker.Controls.OfType(Of TextBox)().Single()
            Dim status = picker.Controls.OfType(Of Label)().Single(Function(l) l.Text = "0 sessions shown.")
            box.Text = "monza"
            ' The search's result comes back here, not through Mono's one UI thread, which is
            ' not this test's thread when other tests show windows too.
            Dim held As New HeldContext()
            ' The held context is installed only around the Enter, when the search starts. The
            ' Finally puts the earlier context back.
            Threading.SynchronizationContext.SetSynchronizationContext(held)
            Try
                ' Enter as the message loop hands it on: pre-processed first, then to the box.
                Dim m = Message.Create(box.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero)
                If box.PreProcessControlMessage(m) <> PreProcessControlState.MessageProcessed Then box.WindowTarget.OnMessage(m)
            Finally
                Threading.SynchronizationContext.SetSynchronizationContext(before)
            End Try
            ' Enter starts a search instead of closing the dialog.
            Assert.Equal(DialogResult.None, picker.DialogResult)
            Dim until = Date.UtcNow.AddSeconds(10)
            ' This waits up to 10 s for a queued continuation, or for the status to stop saying
            ' "Searching".
            Do While held.Held.IsEmpty AndAlso status.Text.StartsWith("Searching") AndAlso Date.UtcNow < until
                Threading.Thread.Sleep(20)
            Loop
            Assert.Contains("monza", searched)
            ' The result first, then the search's last progress line, posted to the window.
            Dim pending As Action = Nothing
            ' The queued callbacks run on this thread, in the order they were posted.
            While held.Held.TryDequeue(pending)
                pending()
            End While
            For i = 1 To 5
                ' These calls let the window handle the messages that the continuations posted to
                ' it.
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Next
            Assert.Equal("1 sessions shown.", status.Text)
        End Using
    End Sub
End Class
