''' <summary>Reads the session layout from the preamble of a Race Studio CSV export.</summary>
Public Module CsvSessionReader
    ''' <summary>The rows above the channel header (venue, vehicle, driver, date and time,
    ''' duration, beacon markers) as a session, or Nothing when the file can't be read or has no
    ''' channel header row, as <see cref="TelemetryData.LoadFromCsv"/> would reject it.</summary>
    Public Function ReadSessionInfo(path As String) As SessionInfo
        Dim rows As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        Try
            For Each line In IO.File.ReadLines(path)
                Dim p = TelemetryData.SplitCsvLine(line)
                ' LoadFromCsv's header test: the preamble's start-time row also begins "Time",
                ' but has only two fields. Only the preamble is read, never the samples.
                If line.StartsWith("""Time""", StringComparison.OrdinalIgnoreCase) AndAlso p.Length > 3 Then Return ToInfo(path, rows)
                If p.Length >= 2 Then rows(p(0).Trim()) = p
            Next
        Catch
        End Try
        Return Nothing
    End Function

    Private Function ToInfo(path As String, rows As Dictionary(Of String, String())) As SessionInfo
        ' Race Studio 2 names the track and driver Venue and User; Race Studio 3 writes the
        ' track as the Session row and the driver as Racer.
        Dim info As New SessionInfo With {
            .SourcePath = path,
            .Track = Value(rows, "Venue", "Session"),
            .Vehicle = Value(rows, "Vehicle"),
            .Racer = Value(rows, "User", "Racer"),
            .Championship = Value(rows, "Championship"),
            .SessionType = Value(rows, "Session Type"),
            .DurationSeconds = TelemetryData.ParseDouble(Row(rows, "Duration"), 1)}
        ' The logger's local clock, e.g. "Sunday, August 2, 2026" and "6:22 PM". A file without
        ' them keeps MinValue, which the finders skip.
        Dim start As DateTime
        If DateTime.TryParse(Value(rows, "Date") & " " & Value(rows, "Time"), Globalization.CultureInfo.InvariantCulture,
                             Globalization.DateTimeStyles.AllowWhiteSpaces, start) Then info.StartTime = start
        ' Beacon markers are the session-clock times where each segment ends; the last one is
        ' the end of the session, not a crossing of the line.
        Dim markers = Row(rows, "Beacon Markers")
        For i = 1 To markers.Length - 1
            Dim m = TelemetryData.ParseDouble(markers, i)
            If m > 0 AndAlso m < info.DurationSeconds Then info.Crossings.Add(m)
        Next
        ' Lap 0 runs from the start to the first crossing and the last lap to the end.
        For i = 0 To info.Crossings.Count
            Dim lapStart = If(i = 0, 0.0, info.Crossings(i - 1))
            Dim lapEnd = If(i < info.Crossings.Count, info.Crossings(i), info.DurationSeconds)
            info.Laps.Add(New LapInfo With {.Index = i, .StartSeconds = lapStart, .DurationSeconds = lapEnd - lapStart})
        Next
        Return info
    End Function

    Private Function Row(rows As Dictionary(Of String, String()), name As String) As String()
        Dim p As String() = Nothing
        Return If(rows.TryGetValue(name, p), p, Array.Empty(Of String)())
    End Function

    ''' <summary>The first field after the name of the first of the rows present, or "".</summary>
    Private Function Value(rows As Dictionary(Of String, String()), ParamArray names As String()) As String
        For Each n In names
            Dim p = Row(rows, n)
            If p.Length >= 2 Then Return p(1).Trim()
        Next
        Return ""
    End Function
End Module
