''' <summary>
''' Reads AiM .xrk / .xrz logs through the AiM reader library and resamples the
''' telemetry onto a fixed 20 Hz grid.
''' </summary>
Partial Public NotInheritable Class XrkReader

    ''' <summary>
    ''' Single lock shared by the one-time library load in IsAvailable and by every open/read/close
    ''' sequence in WithOpenFile, so only one thread drives the native reader at a time.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object
    ''' <summary>
    ''' Set inside the lock before TryLoadLibrary runs, so the load is attempted at most once per
    ''' process; a failed load is never retried.
    ''' </summary>
    Private Shared checked As Boolean = False
    Private Shared available As Boolean = False
    ''' <summary>
    ''' Signalled only after available holds its final value, which lets IsAvailable return without
    ''' taking the lock once the check has finished.
    ''' </summary>
    Private Shared ReadOnly availabilityKnown As New Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' Shared by all callers and overwritten by the most recent failure; it is not cleared on
    ''' success, so read it only right after a call returned Nothing.
    ''' </summary>
    Public Shared Property LastError As String = ""

    ''' <summary>
    ''' Rate of the output grid: sample i sits at i / 20 seconds. It is also passed to the native
    ''' reader as its GPS sample frequency.
    ''' </summary>
    Private Const TelemetryHz As Double = 20.0

    ''' <summary>
    ''' Name patterns are tried in array order, so an earlier, more specific pattern wins over a
    ''' later, broader one. Names are compared after removing spaces and underscores and
    ''' lowercasing.
    ''' </summary>
    Private Shared ReadOnly ThrottleNames As String() = {"throttlepos", "throttle", "tps", "pps", "pedalpos", "pedal", "accelpos"}
    ''' <summary>
    ''' Any of these substrings in a normalised name disqualifies it. For example, "TPS Target"
    ''' matches "tps" but is rejected by "target".
    ''' </summary>
    Private Shared ReadOnly ThrottleNot As String() = {"gps", "target", "cut", "limit", "map", "state", "sw"}
    Private Shared ReadOnly BrakeNames As String() = {"brklight", "brakelight", "brakesw", "brakeswitch", "brakepress", "brakepres", "brakepos", "brake", "brk"}
    Private Shared ReadOnly BrakeNot As String() = {"gps", "park", "temp", "bias", "fluid", "wear", "lamp", "warn"}
    Private Shared ReadOnly SteerNames As String() = {"steerang", "steeringang", "steeringwheel", "steering", "steer"}
    Private Shared ReadOnly SteerNot As String() = {"spd", "speed", "rate", "gps", "flag", "sas"}
    Private Shared ReadOnly GearNames As String() = {"displaygear", "gear"}
    Private Shared ReadOnly GearNot As String() = {"ratio", "temp", "oil", "gps"}

    ''' <summary>
    ''' Caps how many user-requested extra series are kept. Only channels that were actually found
    ''' count toward the cap.
    ''' </summary>
    Private Const MaxExtras As Integer = 3

    ''' <summary>
    ''' All members are Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property IsAvailable As Boolean
        Get
            ' Fast path once the check has completed, with no locking.
            If availabilityKnown.IsSet Then Return available
            SyncLock Gate
                If Not checked Then
                    checked = True
                    available = TryLoadLibrary()
                    availabilityKnown.Set()
                End If
                Return available
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns False with LastError set on every failure path, including exceptions from the native
    ''' calls.
    ''' </summary>
    Private Shared Function TryLoadLibrary() As Boolean
        Try
            If Not Environment.Is64BitProcess Then
                LastError = "The AiM reader needs a 64-bit process."
                Return False
            End If

            Dim xrkDir = IO.Path.Combine(AppContext.BaseDirectory, "xrk")
            ' The native DLL is expected in an "xrk" folder next to the application; checking for
            ' it first gives a readable message instead of a load exception.
            If Not IO.File.Exists(IO.Path.Combine(xrkDir, XrkNative.DllName)) Then
                LastError = "AiM reader library not found: " & xrkDir
                Return False
            End If

            ' Resolve the library's dependencies from this directory.
            XrkNative.SetDllDirectory(xrkDir)
            ' Establish the library's reader state before the first file task.
            XrkNative.get_library_date()
            ' Makes the native reader deliver GPS channels at the same 20 Hz used by Resample.
            XrkNative.set_GPS_sample_freq(TelemetryHz)
            Return True
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Reads the session layout & AiM lap markers only (no telemetry).</summary>
    Public Shared Function ReadSessionInfo(path As String) As SessionInfo
        ' Only session metadata and laps are read; the handle is closed by WithOpenFile once the
        ' lambda returns.
        Return WithOpenFile(path, Function(f) ReadOpenFile(f, path))
    End Function

    ''' <summary>
    ''' Reads full telemetry (speed, GPS, throttle/brake/steering/gear, optional extras)
    ''' normalised onto a fixed 20 Hz grid. Channel selection follows mapping;
    ''' nothing set = auto-detect.
    ''' </summary>
    Public Shared Function ReadTelemetry(path As String,
                                         Optional mapping As ChannelMapping = Nothing) As TelemetryData
        ' A null mapping is replaced with an empty one in BuildTelemetry, which means every role
        ' is auto-detected.
        Return WithOpenFile(path, Function(f) BuildTelemetry(f, path, mapping))
    End Function

    ''' <summary>
    ''' T is constrained to a class so that Nothing can be returned on any failure. The work
    ''' delegate gets the native file handle, which is valid only while it runs.
    ''' </summary>
    Private Shared Function WithOpenFile(Of T As Class)(path As String, work As Func(Of Integer, T)) As T
        ' Returns Nothing when the library could not be loaded; LastError then holds the reason
        ' from TryLoadLibrary.
        If Not IsAvailable Then Return Nothing
        SyncLock Gate
            ' .xrz files and non-ASCII paths are copied to a private temp path
            ' before the native reader opens them.
            Dim nativePath = path
            Dim tempDir As String = Nothing
            Dim ext As String = IO.Path.GetExtension(path).ToLowerInvariant()
            Try
                ' A path with any character above code 127 triggers the copy, as does the .xrz
                ' extension. The copy keeps the original extension, so the native reader sees the
                ' same kind of file under a plain ASCII name.
                If ext = ".xrz" OrElse path.Any(Function(c) c > ChrW(127)) Then
                    ' A fresh GUID-named directory per call keeps concurrent processes from
                    ' colliding on the temp file.
                    tempDir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "talvalin_" & Guid.NewGuid().ToString("N"))).FullName
                    nativePath = IO.Path.Combine(tempDir, "session" & ext)
                    IO.File.Copy(path, nativePath, True)
                End If

                Dim f = XrkNative.open_file(nativePath)
                ' A handle of zero or less means the open failed; the reader's own error text is
                ' recorded instead of throwing.
                If f <= 0 Then
                    LastError = XrkNative.Text(XrkNative.get_last_open_error())
                    Return Nothing
                End If
                Try
                    Return work(f)
                Finally
                    ' The inner Finally closes the handle even if work throws. The outer Catch
                    ' then records the message and returns Nothing.
                    XrkNative.close_file_i(f)
                End Try
            Catch ex As Exception
                LastError = ex.Message
                Return Nothing
            Finally
                If tempDir IsNot Nothing Then
                    ' Cleanup errors, such as the file still being locked, are swallowed so they
                    ' cannot hide the real result.
                    Try : IO.Directory.Delete(tempDir, True) : Catch : End Try
                End If
            End Try
        End SyncLock
    End Function

    Private Shared Function BuildTelemetry(f As Integer,
                                           sourcePath As String,
                                           mapping As ChannelMapping) As TelemetryData
        ' Session info is read first because its duration and laps drive the grid length and the
        ' track-map trimming below.
        Dim info = ReadOpenFile(f, sourcePath)
        mapping = If(mapping, New ChannelMapping())

        ' Speed is required; driver channels are optional and nullable by design.
        Dim speed = ReadRaw(f, True, FindChannel(f, True, {"gpsspeed"}, Nothing, 2, True))
        ' GPS-derived channels are looked up by exact normalised name in the GPS group only; rpm
        ' is looked up in the logger group only.
        Dim latG = ReadRaw(f, True, FindChannel(f, True, {"gpslatacc"}, Nothing, 2, True))
        Dim lonGacc = ReadRaw(f, True, FindChannel(f, True, {"gpslonacc"}, Nothing, 2, True))
        Dim gpsLat = ReadRaw(f, True, FindChannel(f, True, {"gpslatitude"}, Nothing, 2, True))
        Dim gpsLon = ReadRaw(f, True, FindChannel(f, True, {"gpslongitude"}, Nothing, 2, True))
        Dim rpm = ReadRaw(f, False, FindChannel(f, False, {"rpm"}, Nothing, 2, True))

        ' Auto-pick each role independently.
        Dim autoT As ChannelPick = AutoPick(f, ThrottleNames, ThrottleNot, 20)
        Dim autoB As ChannelPick = AutoPick(f, BrakeNames, BrakeNot, 20)
        Dim autoS As ChannelPick = AutoPick(f, SteerNames, SteerNot, 20)
        ' Auto-detection searches only the logger channel group, never the GPS group. Gear needs
        ' just 5 samples, while the analogue roles need 20.
        Dim autoG As ChannelPick = AutoPick(f, GearNames, GearNot, 5)

        ' Honour the work file's mapping ("-" = none, blank = auto).
        Dim throttle = ReadPick(f, ResolveRole(f, mapping.Throttle, autoT))
        Dim brake = ReadPick(f, ResolveRole(f, mapping.Brake, autoB))
        Dim steering = ReadPick(f, ResolveRole(f, mapping.Steering, autoS))
        Dim gear = ReadPick(f, ResolveRole(f, mapping.Gear, autoG))

        ' User-enabled extra plots (raw samples, resampled below).
        Dim extraPicks As New List(Of RawChannel)
        ' Entries that are blank, "-" or not present in the file are dropped without any message.
        For Each name In If(mapping.Extras, New List(Of String))
            If extraPicks.Count >= MaxExtras Then Exit For
            If String.IsNullOrWhiteSpace(name) OrElse name = "-" Then Continue For
            Dim e = ReadPick(f, FindByName(f, name))
            If e IsNot Nothing Then extraPicks.Add(e)
        Next

        ' A file with neither speed nor rpm yields no telemetry at all.
        If speed Is Nothing AndAlso rpm Is Nothing Then Return Nothing

        ' The grid covers at least 1 second, and is extended to the last timestamp of the listed
        ' raw channels when that exceeds the session duration.
        Dim duration As Double = Math.Max(info.DurationSeconds, 1.0)
        For Each raw In {speed, latG, lonGacc, gpsLat, gpsLon, rpm, throttle, brake}
            If raw IsNot Nothing Then duration = Math.Max(duration, raw.EndSeconds)
        Next

        ' Worked example: a duration of 90.03 s gives Floor(1800.6) + 1 = 1801 samples, the last
        ' one at 90.0 s. Count is therefore always at least 21.
        Dim count = CInt(Math.Floor(duration * TelemetryHz)) + 1
        Dim speedMsArr = Resample(speed, count)
        Dim latGArr = Resample(latG, count)
        Dim lonGaccArr = Resample(lonGacc, count)
        Dim gpsLatArr = Resample(gpsLat, count)
        Dim gpsLonArr = Resample(gpsLon, count)
        Dim rpmArr = Resample(rpm, count)
        Dim throttleArr = Resample(throttle, count)
        Dim brakeArr = Resample(brake, count)
        Dim steeringArr = Resample(steering, count)
        Dim gearArr = Resample(gear, count)

        ' Throttle may be logged as 0-1; scale it up to 0-100.
        If throttleArr IsNot Nothing AndAlso throttleArr.Max() <= 1.5 Then
            throttleArr = throttleArr.Select(Function(v) v * 100).ToArray()
        End If

        ' A brake channel above 1.5 is normalised by its peak to 0-1.
        If brakeArr IsNot Nothing Then
            Dim bMax As Double = brakeArr.Max()
            If bMax > 1.5 Then
                ' Values are divided by the session peak, so with an 80 bar peak, 40 bar becomes
                ' 0.5; negatives become 0. A channel whose peak is 1.5 or less is left as is and
                ' clamped to 0-1 later.
                brakeArr = brakeArr.Select(Function(v) Math.Max(0.0, v / bMax)).ToArray()
            End If
        End If

        Dim data As New TelemetryData With {
            .SourcePath = sourcePath,
            .SamplePeriodSeconds = 1.0 / TelemetryHz,
            .DurationSeconds = duration,
            .Description = "AiM session file",
            .Track = If(info.Track, ""),
            .Racer = If(info.Racer, ""),
            .Vehicle = If(info.Vehicle, ""),
            .HasThrottle = throttleArr IsNot Nothing,
            .HasBrake = brakeArr IsNot Nothing,
            .HasSteering = steeringArr IsNot Nothing,
            .HasGear = gearArr IsNot Nothing,
            .ThrottleChannel = If(throttle?.Name, ""),
            .BrakeChannel = If(brake?.Name, ""),
            .SteeringChannel = If(steering?.Name, ""),
            .GearChannel = If(gear?.Name, ""),
            .AutoThrottleChannel = PickName(f, autoT),
            .AutoBrakeChannel = PickName(f, autoB),
            .AutoSteeringChannel = PickName(f, autoS),
            .AutoGearChannel = PickName(f, autoG)
        }
        ' Lists every channel with two or more samples, not just the ones used, presumably so a
        ' mapping can choose among them.
        data.Channels.AddRange(ListChannels(f))
        data.LapStarts.AddRange(info.Laps.Select(Function(l) l.StartSeconds))
        ' Extras reuse the same grid length, so they line up index for index with Samples.
        For Each ex In extraPicks
            data.Extras.Add(New ExtraSeries With {
                .Name = ex.Name,
                .Units = ex.Units,
                .Values = Resample(ex, count)
            })
        Next

        ' Steering sign: the sign of steering * lat-G summed above 25 km/h tells
        ' whether the steering sensor is inverted.
        If steeringArr IsNot Nothing AndAlso latGArr IsNot Nothing AndAlso speedMsArr IsNot Nothing Then
            ' Cornering should make steering and lateral G agree in sign, so a negative sum over
            ' the run marks the steering sensor as inverted. Low speeds are skipped, where the two
            ' signals are less reliable.
            Dim steerSignAcc As Double = 0.0
            For i = 0 To count - 1
                ' Resampled GPS speed is in m/s; multiplying by 3.6 gives km/h, so 10 m/s is 36
                ' km/h.
                Dim speedKmh = speedMsArr(i) * 3.6
                If speedKmh > 25 Then steerSignAcc += steeringArr(i) * latGArr(i)
            Next
            ' SteeringSign keeps whatever value TelemetryData gives it by default when steering,
            ' lateral G or speed is missing.
            data.SteeringSign = If(steerSignAcc < 0.0, -1, 1)
        End If

        ' Each array element is filled in place field by field; roles with no data leave their
        ' fields at the element's default.
        Dim samples(count - 1) As TelemetrySample
        For i = 0 To count - 1
            samples(i).Time = i / TelemetryHz
            If speedMsArr IsNot Nothing Then samples(i).Speed = speedMsArr(i) * 3.6
            ' CInt rounds to the nearest integer, with halves going to the even number, so an
            ' interpolated gear of 2.5 becomes 2 and 3.5 becomes 4.
            If rpmArr IsNot Nothing Then samples(i).RPM = CInt(rpmArr(i))
            If latGArr IsNot Nothing Then samples(i).LatG = latGArr(i)
            If lonGaccArr IsNot Nothing Then samples(i).LonGacc = lonGaccArr(i)
            If gpsLatArr IsNot Nothing Then samples(i).Lat = gpsLatArr(i)
            If gpsLonArr IsNot Nothing Then samples(i).Lon = gpsLonArr(i)
            If throttleArr IsNot Nothing Then samples(i).Throttle = Math.Max(0.0, Math.Min(100.0, throttleArr(i)))
            If brakeArr IsNot Nothing Then samples(i).Brake = Math.Max(0.0, Math.Min(1.0, brakeArr(i)))
            If steeringArr IsNot Nothing Then samples(i).Steering = steeringArr(i)
            If gearArr IsNot Nothing Then samples(i).Gear = CInt(gearArr(i))
        Next
        data.Samples = samples
        ' This is 0 when no rpm channel exists; the array is never empty because count is at least
        ' 21.
        data.MaxRpm = samples.Max(Function(x) x.RPM)

        ' Track map from the resampled GPS position, trimmed to the shortest full lap.
        If gpsLatArr IsNot Nothing AndAlso gpsLonArr IsNot Nothing Then
            Dim mapStartIdx As Integer = 0
            Dim mapEndIdx As Integer = count - 1
            Dim bestLap As LapInfo = Nothing
            For Each lap In info.Laps
                ' Lap.Index is the native lap number, not the list position. Lap 0, the out-lap,
                ' and any lap whose Index + 1 reaches the lap count (normally the last, in-lap)
                ' are excluded.
                If lap.Index < 1 OrElse lap.Index + 1 >= info.Laps.Count Then Continue For
                ' Laps of 10 s or less are treated as spurious markers and ignored.
                If lap.DurationSeconds <= 10.0 Then Continue For
                If bestLap Is Nothing OrElse lap.DurationSeconds < bestLap.DurationSeconds Then bestLap = lap
            Next

            ' If no lap qualified but there are at least two, native lap 1 is used when present;
            ' otherwise the whole session is drawn.
            If bestLap Is Nothing AndAlso info.Laps.Count >= 2 Then
                bestLap = info.Laps.FirstOrDefault(Function(l) l.Index = 1)
            End If

            If bestLap IsNot Nothing Then
                ' Worked example: a lap from 62.3 s lasting 95.1 s maps to indices Floor(1246) =
                ' 1246 through Ceiling(3148) = 3148, clamped to the grid.
                mapStartIdx = Math.Max(0, CInt(Math.Floor(bestLap.StartSeconds * TelemetryHz)))
                mapEndIdx = Math.Min(count - 1, CInt(Math.Ceiling((bestLap.StartSeconds + bestLap.DurationSeconds) * TelemetryHz)))
            End If

            ' Every 4th grid sample is kept, giving a 5 Hz outline.
            Dim skip = 4
            Dim lats As New List(Of Double)
            Dim lons As New List(Of Double)
            For i = mapStartIdx To mapEndIdx Step skip
                ' Points within 0.001 degrees of zero on either axis are dropped as having no GPS
                ' fix.
                If Math.Abs(gpsLatArr(i)) > 0.001 AndAlso Math.Abs(gpsLonArr(i)) > 0.001 Then
                    lats.Add(gpsLatArr(i))
                    lons.Add(gpsLonArr(i))
                End If
            Next
            If bestLap IsNot Nothing AndAlso lats.Count > 2 Then
                ' Repeating the first point closes the outline, but only when a single lap was
                ' selected.
                lats.Add(lats(0))
                lons.Add(lons(0))
            End If
            data.MapLat = lats.ToArray()
            data.MapLon = lons.ToArray()
        End If

        Return data
    End Function

    ''' <summary>
    ''' Logger channels come first, then GPS channels; a group count of zero makes the loop run no
    ''' times.
    ''' </summary>
    Private Shared Function ListChannels(f As Integer) As List(Of ChannelInfo)
        Dim channels As New List(Of ChannelInfo)
        ' Both channel groups; channels with fewer than two samples are skipped.
        For Each isGps In {False, True}
            Dim n = If(isGps, XrkNative.get_GPS_channels_count(f), XrkNative.get_channels_count(f)) - 1
            For i = 0 To n
                Dim samples = If(isGps, XrkNative.get_GPS_channel_samples_count(f, i),
                   XrkNative.get_channel_samples_count(f, i))
                If samples >= 2 Then
                    channels.Add(New ChannelInfo With {
                    .Name = XrkNative.Text(If(isGps, XrkNative.get_GPS_channel_name(f, i), XrkNative.get_channel_name(f, i))).Trim(),
                    .Units = XrkNative.Text(If(isGps, XrkNative.get_GPS_channel_units(f, i), XrkNative.get_channel_units(f, i))).Trim(),
                    .SampleCount = samples,
                    .IsGps = isGps})
                End If
            Next
        Next
        Return channels
    End Function

    ''' <summary>
    ''' Text fields are trimmed; laps whose native info call fails are skipped, so Laps can have
    ''' gaps in Index.
    ''' </summary>
    Private Shared Function ReadOpenFile(f As Integer, path As String) As SessionInfo
        Dim info As New SessionInfo With {
            .SourcePath = path,
            .SourceKind = IO.Path.GetExtension(path).TrimStart("."c).ToUpperInvariant(),
            .Track = XrkNative.Text(XrkNative.get_track_name(f)).Trim(),
            .Vehicle = XrkNative.Text(XrkNative.get_vehicle_name(f)).Trim(),
            .Racer = XrkNative.Text(XrkNative.get_racer_name(f)).Trim(),
            .Championship = XrkNative.Text(XrkNative.get_championship_name(f)).Trim(),
            .SessionType = XrkNative.Text(XrkNative.get_session_type_name(f)).Trim()
        }
        ' Nine ints in C tm order: sec, min, hour, mday, mon (0-based), year - 1900, ... in the
        ' logger's local time. No date leaves StartTime at MinValue, which the finders drop.
        Dim p = XrkNative.get_date_and_time(f)
        ' A null pointer means the file has no date, which leaves StartTime and
        ' StartTimeHasSeconds at their defaults.
        If p <> IntPtr.Zero Then
            Dim tm(8) As Integer
            Runtime.InteropServices.Marshal.Copy(p, tm, 0, 9)
            info.StartTime = New DateTime(tm(5) + 1900, tm(4) + 1, tm(3), tm(2), tm(1), tm(0), DateTimeKind.Local)
            info.StartTimeHasSeconds = True
        End If
        Dim duration As Double
        ' DurationSeconds is only overwritten when the native call reports success.
        If XrkNative.get_session_duration(f, duration) > 0 Then info.DurationSeconds = duration
        For i = 0 To XrkNative.get_laps_count(f) - 1
            Dim start, length As Double
            If XrkNative.get_lap_info(f, i, start, length) <= 0 Then Continue For
            info.Laps.Add(New LapInfo With {.Index = i, .StartSeconds = start, .DurationSeconds = length})
            ' Lap 0 is the out-lap from the pits; every later lap starts at a start/finish crossing.
            If i > 0 Then info.Crossings.Add(start)
        Next
        Return info
    End Function

    ' A channel chosen by automatic detection or exact user selection.
    Private Class ChannelPick
        ''' <summary>
        ''' Selects which native channel group Index refers to.
        ''' </summary>
        Public IsGps As Boolean
        Public Index As Integer
    End Class

    ''' <summary>
    ''' Substring matching with excludes over the logger group only; returns Nothing when no channel
    ''' qualifies.
    ''' </summary>
    Private Shared Function AutoPick(f As Integer, patterns As String(), excludes As String(), minSamples As Integer) As ChannelPick
        Dim idx = FindChannel(f, False, patterns, excludes, minSamples, False)
        Return If(idx >= 0, New ChannelPick With {.IsGps = False, .Index = idx}, Nothing)
    End Function

    ''' <summary>Find an exact XRK channel by name in both AiM channel groups.</summary>
    Private Shared Function FindByName(f As Integer, name As String) As ChannelPick
        ' The name is normalised the same way as in FindChannel, so "Brake Press" and
        ' "brake_press" both match a channel named "BrakePress".
        Dim key = name.Replace(" ", "").Replace("_", "").ToLowerInvariant
        For Each isGps In {False, True}
            ' The logger group is searched before the GPS group, so a name present in both
            ' resolves to the logger channel.
            Dim i = FindChannel(f, isGps, {key}, Nothing, 2, True)
            If i >= 0 Then Return New ChannelPick With {.IsGps = isGps, .Index = i}
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Apply one role of a work-file mapping: "-" stores no selection (no auto
    ''' fallback); an exact name selects that channel (automatic detection if it
    ''' is absent); blank stores automatic detection.
    ''' </summary>
    Private Shared Function ResolveRole(f As Integer, requested As String, auto As ChannelPick) As ChannelPick
        ' "-" means "no channel" and suppresses auto-detection for this role.
        If requested = "-" Then Return Nothing
        If Not String.IsNullOrWhiteSpace(requested) Then
            Dim pick = FindByName(f, requested)
            ' A requested name that is absent from this file falls back to the auto pick instead
            ' of leaving the role empty.
            If pick IsNot Nothing Then Return pick
        End If
        Return auto
    End Function

    ''' <summary>
    ''' Returns the trimmed native name, or an empty string when nothing was picked.
    ''' </summary>
    Private Shared Function PickName(f As Integer, pick As ChannelPick) As String
        If pick Is Nothing Then Return ""
        Return XrkNative.Text(
            If(pick.IsGps, XrkNative.get_GPS_channel_name(f, pick.Index),
            XrkNative.get_channel_name(f, pick.Index))).Trim()
    End Function

    Private Shared Function ReadPick(f As Integer, pick As ChannelPick) As RawChannel
        If pick Is Nothing Then Return Nothing
        Return ReadRaw(f, pick.IsGps, pick.Index)
    End Function

    ''' <summary>Find a channel whose name matches one of patterns (in priority order).</summary>
    Private Shared Function FindChannel(f As Integer, isGps As Boolean,
                                         patterns As String(), excludes As String(),
                                         minSamples As Integer,
                                         exact As Boolean) As Integer
        ' Names are fetched and normalised once, then scanned once per pattern. Because patterns
        ' form the outer loop, pattern priority beats channel order.
        Dim n = If(isGps, XrkNative.get_GPS_channels_count(f), XrkNative.get_channels_count(f))
        Dim names(n - 1) As String
        For i = 0 To n - 1
            Dim raw = XrkNative.Text(If(isGps, XrkNative.get_GPS_channel_name(f, i), XrkNative.get_channel_name(f, i)))
            names(i) = raw.Replace(" ", "").Replace("_", "").ToLowerInvariant
        Next
        For Each pattern In patterns
            For i = 0 To n - 1
                ' Exact mode needs full equality with the normalised name; otherwise the pattern
                ' only has to occur somewhere in it.
                Dim hit = If(exact, names(i) = pattern, names(i).Contains(pattern))
                If Not hit Then Continue For
                If excludes IsNot Nothing AndAlso excludes.Any(Function(x) names(i).Contains(x)) Then Continue For
                If (If(isGps, XrkNative.get_GPS_channel_samples_count(f, i),
                    XrkNative.get_channel_samples_count(f, i))) < minSamples Then Continue For
                ' Returns the first qualifying index, or -1, which ReadRaw treats as "no channel".
                Return i
            Next
        Next
        Return -1
    End Function

    Private Shared Function ReadRaw(f As Integer, isGps As Boolean, index As Integer) As RawChannel
        ' Accepts the -1 from FindChannel directly, so callers can chain the two without checks.
        If index < 0 Then Return Nothing
        Dim count = If(isGps, XrkNative.get_GPS_channel_samples_count(f, index),
                       XrkNative.get_channel_samples_count(f, index))
        ' At least two samples are needed for Resample to interpolate between neighbours.
        If count < 2 Then Return Nothing

        Dim times(count - 1) As Double
        Dim values(count - 1) As Double
        Dim read = If(isGps, XrkNative.get_GPS_channel_samples(f, index, times, values, count),
                      XrkNative.get_channel_samples(f, index, times, values, count))
        ' The native call reports how many samples it actually filled; the arrays are shrunk to
        ' that number when it is fewer than requested.
        If read <= 1 Then Return Nothing

        If read < count Then
            ReDim Preserve times(read - 1)
            ReDim Preserve values(read - 1)
        End If

        ' GPS times and large time values are in milliseconds; convert to seconds.
        Dim toSeconds As Double = If(isGps OrElse times(times.Length - 1) > 100000, 0.001, 1.0)
        For i = 0 To times.Length - 1
            times(i) *= toSeconds
        Next
        Return New RawChannel With {
            .Times = times,
            .Values = values,
            .Name = XrkNative.Text(If(isGps, XrkNative.get_GPS_channel_name(f, index), XrkNative.get_channel_name(f, index))).Trim(),
            .Units = XrkNative.Text(If(isGps, XrkNative.get_GPS_channel_units(f, index), XrkNative.get_channel_units(f, index))).Trim()
        }
    End Function

    ''' <summary>
    ''' Linear interpolation onto the 20 Hz grid, holding the first and last values outside the
    ''' channel's time range.
    ''' </summary>
    Private Shared Function Resample(raw As RawChannel, count As Integer) As Double()
        If raw Is Nothing Then Return Nothing
        Dim t = raw.Times, v = raw.Values
        Dim result(count - 1) As Double
        ' k only moves forward across all grid points, so the whole pass is linear in the sample
        ' count.
        Dim k = 0
        For i = 0 To count - 1
            Dim ts = i / TelemetryHz
            ' The bound keeps k + 1 a valid index. Example: times {0, 0.1, 0.2} with values {0,
            ' 10, 20} at ts = 0.15 stop at k = 1, giving frac 0.5 and a result of 15.
            While k < t.Length - 2 AndAlso t(k + 1) < ts
                k += 1
            End While
            If ts <= t(0) Then
                result(i) = v(0)
            ElseIf ts >= t(t.Length - 1) Then
                result(i) = v(v.Length - 1)
            Else
                Dim span = t(k + 1) - t(k)
                ' Duplicate timestamps give a zero span; frac 0 then returns v(k) instead of
                ' dividing by zero.
                Dim frac = If(span > 0, (ts - t(k)) / span, 0.0)
                result(i) = v(k) + (v(k + 1) - v(k)) * frac
            End If
        Next
        Return result
    End Function

    Private Class RawChannel
        Public Times() As Double
        Public Values() As Double
        Public Name As String = ""
        Public Units As String = ""
        Public ReadOnly Property EndSeconds As Double
            Get
                ' Valid only after ReadRaw has converted times to seconds; it is used to extend
                ' the grid duration.
                Return Times(Times.Length - 1)
            End Get
        End Property
    End Class

End Class
