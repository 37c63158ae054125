Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.Json

Public Module StartFinishStore

    Private ReadOnly JsonOptions As New JsonSerializerOptions With {.WriteIndented = True}

    ' A start and finish line counts as the same one while it sits within
    ' this many metres of another - close enough to be one track's gate.
    Private Const SameTrackMetres As Double = 50

    ' Read back without touching the disk each time. Moving between videos
    ' rereads every saved line - each one parsed from the file - for every
    ' finish-line test. So reads remember their answer, and the answer is
    ' forgotten when Save adds a line.
    Private savedVersion As Integer
    ''' <summary>
    ''' Per ride this holds the store version, whether a mark was found, and its latitude and
    ''' longitude.
    ''' </summary>
    Private ReadOnly MarkCache As New ConditionalWeakTable(Of TelemetryData, Tuple(Of Integer, Boolean, Double, Double))

    Private Function StorePath() As String
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TalvaLin")
        ' CreateDirectory does nothing when the folder already exists.
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, "StartFinishLines.json")
    End Function

    ' A file that can't be read counts as no lines, unless the caller is about to write over it:
    ' then the error is thrown, so the saved lines are not lost.
    Public Function LoadAll(Optional forSave As Boolean = False) As List(Of StartFinishPoint)
        Try
            Dim storePath = StartFinishStore.StorePath()
            If File.Exists(storePath) Then
                Dim loaded = JsonSerializer.Deserialize(Of List(Of StartFinishPoint))(File.ReadAllText(storePath))
                If loaded IsNot Nothing Then Return loaded
            End If
        Catch When Not forSave
        End Try
        Return New List(Of StartFinishPoint)()
    End Function

    Public Sub Save(point As StartFinishPoint)
        Dim existing = LoadAll(True)
        ' A start and finish line from the same track replaces the earlier
        ' one rather than piling up alongside it. Lines without a track name
        ' are matched by distance alone.
        existing.RemoveAll(Function(p) (point.Track <> "" AndAlso String.Equals(p.Track, point.Track, StringComparison.OrdinalIgnoreCase)) OrElse
                                            LineCrossings.DistanceMetres(p.Lat, p.Lon, point.Lat, point.Lon) < SameTrackMetres)
        existing.Add(point)
        File.WriteAllText(StorePath(), JsonSerializer.Serialize(existing, JsonOptions))
        ' Bumping the version makes every cached MarkFor answer stale.
        Threading.Interlocked.Increment(savedVersion)
    End Sub

    ' The start and finish mark for this video: the saved line that crosses
    ' its track, or else where the second lap began. A video with neither
    ' answers nothing.
    Public Function MarkFor(data As TelemetryData, ByRef lat As Double, ByRef lon As Double) As Boolean
        If data Is Nothing OrElse Not data.IsLoaded Then Return False

        ' The version is read before the work is done. If a Save lands meanwhile, this entry is
        ' stored as stale and is worked out again next time.
        Dim version = savedVersion
        Dim cached As Tuple(Of Integer, Boolean, Double, Double) = Nothing
        If MarkCache.TryGetValue(data, cached) AndAlso cached.Item1 = version Then
            lat = cached.Item3
            lon = cached.Item4
            Return cached.Item2
        End If

        Dim found = False
        Try
            Dim match = FindFor(data)
            If match IsNot Nothing Then
                lat = match.Lat
                lon = match.Lon
                found = True
            ElseIf data.LapStarts.Count > 1 Then
                found = LineCrossings.PositionAt(data, data.LapStarts(1), lat, lon)
            End If
        Catch
            found = False
        End Try
        ' Failures and misses are cached as well, so they are not retried until the next Save.
        MarkCache.Remove(data)
        MarkCache.Add(data, Tuple.Create(version, found, lat, lon))
        Return found
    End Function

    ' The saved start and finish line that sits across this video's track.
    Public Function FindFor(data As TelemetryData) As StartFinishPoint
        If data Is Nothing OrElse Not data.IsLoaded Then Return Nothing

        Dim best As StartFinishPoint = Nothing
        Dim bestDistance = Double.MaxValue
        For Each line In LoadAll()
            Dim distance = LineCrossings.NearestDistanceMetres(data, line.Lat, line.Lon)
            ' The nearest saved line within 50 m wins; with none that close, the result is
            ' Nothing.
            If distance < SameTrackMetres AndAlso distance < bestDistance Then
                best = line
                bestDistance = distance
            End If
        Next
        Return best
    End Function

End Module
