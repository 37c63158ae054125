Option Strict On
Imports System.Globalization
Imports System.IO

''' <summary>Everything read from a Race Studio CSV log, held as per-sample series on a uniform
''' sample clock, plus the channel, lap and identity data that viewers render.</summary>
Public Class TelemetryData

    ' --- Core per-sample series (dense arrays on a uniform clock) -------------------------

    Public Property Samples As TelemetrySample() = Array.Empty(Of TelemetrySample)()

    ''' <summary>
    ''' Matches the loader's 20 Hz default (1 / 20 = 0.05). It is kept whenever the preamble
    ''' gives no usable positive sample rate.
    ''' </summary>
    Public Property SamplePeriodSeconds As Double = 0.05

    Public Property SourcePath As String = ""

    Public Property DurationSeconds As Double = 0

    ''' <summary>Session-clock time where each lap begins; entry 0 is the run-up lap.</summary>
    Public Property LapStarts As New List(Of Double)

    Public Property MaxRpm As Integer = 0

    Public Property HasThrottle As Boolean

    Public Property HasBrake As Boolean

    Public Property HasSteering As Boolean

    Public Property HasGear As Boolean

    ' --- Channel metadata & selected names --------------------------------------------------

    Public Property Channels As New List(Of ChannelInfo)()

    Public Property AutoThrottleChannel As String = ""

    Public Property AutoBrakeChannel As String = ""

    Public Property AutoSteeringChannel As String = ""

    Public Property AutoGearChannel As String = ""

    ''' <summary>Additional channels overlaid as extra series.</summary>
    Public Property Extras As New List(Of ExtraSeries)()

    ''' <summary>Multiplier for the raw steering channel; -1 for an inverted device.</summary>
    Public Property SteeringSign As Integer = 1

    Public Property ThrottleChannel As String = ""
    Public Property BrakeChannel As String = ""
    Public Property SteeringChannel As String = ""
    Public Property GearChannel As String = ""

    ''' <summary>The track outline, held as two parallel coordinate arrays (latitude and longitude).</summary>
    Public Property MapLat As Double() = Array.Empty(Of Double)()

    Public Property MapLon As Double() = Array.Empty(Of Double)()

    ' --- Identity (not read from the CSV) ---------------------------------------------------

    Public Property Description As String = ""
    Public Property Track As String = ""
    Public Property Racer As String = ""
    Public Property Vehicle As String = ""

    ''' <summary>Delta trace - absent until set.</summary>
    Public Property Delta As DeltaTrace

    Public Function GetDeltaAt(t As Double) As Double?
        Return If(Delta Is Nothing, Nothing, Delta.GetAt(t, SamplePeriodSeconds))
    End Function

    Public Function GetDeltaLabelAt(t As Double) As String
        Return If(Delta Is Nothing, "", Delta.LabelAt(Me, t))
    End Function

    Public ReadOnly Property IsLoaded As Boolean
        Get
            Return Samples IsNot Nothing AndAlso Samples.Length > 0
        End Get
    End Property

    ''' <summary>Parse an AiM Race Studio CSV export: read the sample rate and duration from the
    ''' preamble, find the channel header row, then read time, GPS speed, RPM and GPS accelerations
    ''' from each data row. Throws FileNotFoundException if the file is missing, InvalidDataException
    ''' if it isn't a recognisable AiM CSV.</summary>
    Public Shared Function LoadFromCsv(path As String) As TelemetryData
        ' SourcePath is recorded before the existence check, but a missing file throws, so the
        ' caller never receives this instance.
        Dim t As New TelemetryData With {.SourcePath = path}
        If Not File.Exists(path) Then Throw New FileNotFoundException("Telemetry CSV not found.", path)

        Dim lines As String() = File.ReadAllLines(path)

        Dim headerIdx As Integer = -1
        ' Used when no "Sample Rate" row comes before the header. A row that is present but
        ' unparseable leaves 0 here, because TryParse writes 0 on failure.
        Dim sampleRate As Double = 20

        For i As Integer = 0 To lines.Length - 1
            Dim line As String = lines(i)
            If String.IsNullOrWhiteSpace(line) Then Continue For
            If line.StartsWith("""Sample Rate""", StringComparison.OrdinalIgnoreCase) Then
                Dim p() As String = SplitCsvLine(line)
                If p.Length >= 2 Then Double.TryParse(p(1), NumberStyles.Any, CultureInfo.InvariantCulture, sampleRate)
            ElseIf line.StartsWith("""Duration""", StringComparison.OrdinalIgnoreCase) Then
                Dim p() As String = SplitCsvLine(line)
                Dim d As Double
                If p.Length >= 2 AndAlso Double.TryParse(p(1), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
                    t.DurationSeconds = d
                End If
            ElseIf line.StartsWith("""Time""", StringComparison.OrdinalIgnoreCase) AndAlso SplitCsvLine(line).Length > 3 Then
                headerIdx = i
                Exit For
            End If
        Next

        If headerIdx < 0 Then Throw New InvalidDataException("CSV does not look like an AiM file (no channel header row found).")
        ' This guard also catches the 0 left by a failed parse, so the 0.05 default survives.
        If sampleRate > 0 Then t.SamplePeriodSeconds = 1 / sampleRate

        Dim headers() As String = SplitCsvLine(lines(headerIdx))
        Dim timeCol As Integer = FindColumn(headers, "Time")
        Dim speedCol As Integer = FindColumn(headers, "GPS Speed")
        Dim rpmCol As Integer = FindColumn(headers, "RPM")
        Dim latCol As Integer = FindColumn(headers, "GPS LatAcc")
        Dim lonCol As Integer = FindColumn(headers, "GPS LonAcc")

        If timeCol < 0 Then Throw New InvalidDataException("Time column not found in CSV header row.")

        ' Skips the single row directly after the header, whatever it holds, then any blank
        ' lines.
        Dim dataStart As Integer = headerIdx + 2
        While dataStart < lines.Length AndAlso String.IsNullOrWhiteSpace(lines(dataStart))
            dataStart += 1
        End While

        ' One sample per remaining line at most, with a floor of 16 so a tiny file still gets
        ' a usable capacity.
        Dim samples As New List(Of TelemetrySample)(Math.Max(16, lines.Length - dataStart))
        For i As Integer = dataStart To lines.Length - 1
            Dim line As String = lines(i)
            If String.IsNullOrWhiteSpace(line) Then Continue For
            Dim parts() As String = SplitCsvLine(line)
            ' Only a row too short to reach Time is dropped. Other missing or unparseable
            ' channels read as 0 through ParseDouble.
            If parts.Length <= timeCol Then Continue For
            Dim sample As New TelemetrySample()
            sample.Time = ParseDouble(parts, timeCol)
            sample.Speed = ParseDouble(parts, speedCol)
            ' CInt rounds half to even, so 7450.5 becomes 7450 and 7451.5 becomes 7452. A
            ' value outside the Integer range throws OverflowException.
            sample.RPM = CInt(ParseDouble(parts, rpmCol))
            sample.LatG = ParseDouble(parts, latCol)
            sample.LonGacc = ParseDouble(parts, lonCol)
            samples.Add(sample)
        Next
        t.Samples = samples.ToArray()

        ' Falls back to the last row's Time when the preamble has no positive Duration.
        If t.DurationSeconds <= 0 AndAlso t.Samples.Length > 0 Then
            t.DurationSeconds = t.Samples(t.Samples.Length - 1).Time
        End If
        Return t
    End Function

    ' --- Channel lookups -------------------------------------------------------------------

    Public Function GetSampleAt(sessionTimeSeconds As Double) As TelemetrySample?
        If Not IsLoaded OrElse sessionTimeSeconds < 0 Then Return Nothing
        ' Lookup is by index: row i is taken to be at i × SamplePeriodSeconds, and the Time
        ' column is not consulted. CInt rounds to the nearest sample, so with a 0.05 period, t
        ' = 1.23 gives 24.6, then index 25, the 1.25 s row.
        Dim i As Integer = CInt(sessionTimeSeconds / SamplePeriodSeconds)
        If i < 0 Then i = 0
        If i >= Samples.Length Then Return Nothing
        Return Samples(i)
    End Function

    ''' <summary>Resolve the 0-based lap index and elapsed-in-lap seconds for time <paramref name="t"/>,
    ''' measured on the session clock that <see cref="LapStarts"/> uses.</summary>
    Public Function GetLapAt(t As Double, ByRef lapIndex As Integer, ByRef lapSeconds As Double) As Boolean
        lapIndex = -1
        lapSeconds = 0
        ' On a False result, lapIndex stays -1 and lapSeconds stays 0.
        If LapStarts Is Nothing OrElse LapStarts.Count = 0 Then Return False
        If t < LapStarts(0) Then Return False
        ' Searching from the end assumes LapStarts is ascending. For starts {0, 95.2, 187.9}
        ' and t = 120, the result is lap 1 with 24.8 s elapsed.
        For i As Integer = LapStarts.Count - 1 To 0 Step -1
            If t >= LapStarts(i) Then
                lapIndex = i
                lapSeconds = t - LapStarts(i)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>The k-th extra channel's value at session time t, or Nothing past the end.</summary>
    Public Function GetExtraAt(k As Integer, t As Double) As Double?
        If k < 0 OrElse k >= Extras.Count OrElse t < 0 Then Return Nothing
        Dim v As Double() = Extras(k).Values
        ' Same nearest-sample rounding as GetSampleAt. An extra series shorter than Samples
        ' returns Nothing past its own end.
        Dim i As Integer = CInt(t / SamplePeriodSeconds)
        If i < 0 OrElse i >= v.Length Then Return Nothing
        Return v(i)
    End Function

    ''' <summary>Duration of the i-th timed lap (seconds), or Nothing if it was never closed.</summary>
    Public Function GetLapDuration(i As Integer) As Double?
        ' Lap 0 is the run-up and is never timed. The last lap has no following start, so it
        ' stays open. With three starts, only lap 1 has a duration.
        If i < 1 OrElse LapStarts Is Nothing OrElse i + 1 >= LapStarts.Count Then Return Nothing
        Return LapStarts(i + 1) - LapStarts(i)
    End Function

    ''' <summary>Last-completed-lap and best-completed-lap durations up to and including
    ''' <paramref name="lapIndex"/>'s predecessor.</summary>
    Public Sub GetLastAndBestLap(lapIndex As Integer,
                                 ByRef lastLap As Double?, ByRef bestLap As Double?, ByRef bestLapNumber As Integer)
        ' The lap before lapIndex, but only if it is a timed lap (1 or later).
        lastLap = If(lapIndex - 1 >= 1, GetLapDuration(lapIndex - 1), CType(Nothing, Double?))
        bestLap = Nothing
        ' A bestLapNumber of 0 means no completed timed lap exists yet.
        bestLapNumber = 0
        For ln As Integer = 1 To lapIndex - 1
            Dim d As Double? = GetLapDuration(ln)
            If d Is Nothing Then Continue For
            ' The strict less-than means a tie keeps the earlier lap number.
            If bestLap Is Nothing OrElse d.Value < bestLap.Value Then
                bestLap = d
                bestLapNumber = ln
            End If
        Next
    End Sub

    ' --- CSV plumbing -----------------------------------------------------------------------

    Private Shared Function FindColumn(headers As String(), name As String) As Integer
        For i As Integer = 0 To headers.Length - 1
            ' Quotes are already removed by SplitCsvLine. Trim also tolerates padded header
            ' names.
            If String.Equals(headers(i).Trim(), name, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Friend Shared Function ParseDouble(parts As String(), idx As Integer) As Double
        ' An absent column (-1) or a short row reads as 0 rather than failing the load.
        If idx < 0 OrElse idx >= parts.Length Then Return 0
        Dim d As Double
        If Double.TryParse(parts(idx), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
        Return 0
    End Function

    ''' <summary>
    ''' Quote characters only toggle the in-field state and are never kept. A doubled quote
    ''' toggles twice and adds nothing, and a comma inside quotes stays in the field.
    ''' </summary>
    Friend Shared Function SplitCsvLine(line As String) As String()
        Dim fields As New List(Of String)()
        Dim sb As New System.Text.StringBuilder()
        Dim inQuotes As Boolean = False
        For Each c As Char In line
            If c = """"c Then
                inQuotes = Not inQuotes
            ElseIf c = ","c AndAlso Not inQuotes Then
                fields.Add(sb.ToString())
                sb.Clear()
            Else
                sb.Append(c)
            End If
        Next
        fields.Add(sb.ToString())
        Return fields.ToArray()
    End Function

End Class
