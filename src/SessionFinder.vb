Imports System.Text.Json

''' <summary>
''' Locates the telemetry session that matches a given RaceStudio title,
''' descending from the archive root through the configurable chain of
''' sub-folders (e.g. Race Track ▸ Date).
'''
''' The title arrives as structured data. Folder names are compared against its
''' field values by exact or sanitised equality, never fuzzily.
'''
''' Tiered resolution per folder level:
'''  1. the folder name appears VERBATIM as the field value,
'''  2. the name is the OS-sanitised form of the field value.
''' Unmatched levels are fanned out so the next level's matching can take over.
''' </summary>
Public Class SessionFinder

    Private ReadOnly settings As Rs3Settings
    Private ReadOnly fallbackRoot As String

    ''' <summary>
    ''' Largest start-time gap IsMatch accepts, in either direction.
    ''' </summary>
    Public Property TimeTolerance As TimeSpan = TimeSpan.FromMinutes(5)
    ''' <summary>
    ''' Caps real parses per Find call. Cache hits are free.
    ''' </summary>
    Public Property MaxFilesToRead As Integer = 60
    Public Property MaxFolders As Integer = 400
    ''' <summary>
    ''' The root used by the last search; "" when no root exists.
    ''' </summary>
    Public Property SearchedRoot As String = ""

    ''' <param name="settings">live settings — folder chain + data root; if Nothing
    '''   the default Track ▸ Date chain is used.</param>
    ''' <param name="fallbackRoot">constructor-time root, kept for code paths that
    '''   predate <c>rs3Settings</c>. Ignored when <paramref name="settings"/>
    '''   supplies an existing root.</param>
    Public Sub New(settings As Rs3Settings, Optional fallbackRoot As String = Nothing)
        Me.settings = settings
        Me.fallbackRoot = fallbackRoot
    End Sub

    ''' <summary>Returns the first existing folder among the settings root, the
    ''' fallback root and Documents\AIM Data, or "" if none exists.</summary>
    Public Function ResolveRoot() As String
        ' Roots are tried in order: the settings root, the fallback root, then Documents\AIM Data.
        If settings IsNot Nothing AndAlso IO.Directory.Exists(settings.DataRoot) Then _
            Return settings.DataRoot
        If Not String.IsNullOrWhiteSpace(fallbackRoot) AndAlso IO.Directory.Exists(fallbackRoot) Then _
            Return fallbackRoot
        Dim aimData As String = IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "AIM Data")
        Return If(IO.Directory.Exists(aimData), aimData, "")
    End Function

    Private Const DefaultFolderOrder As String = "4,0"
    Private foldersVisited As Integer

    Public Function Find(title As Rs3SessionTitle) As List(Of SessionMatch)
        Dim matches As New List(Of SessionMatch)
        If title Is Nothing Then Return matches

        Dim root = ResolveRoot()
        SearchedRoot = root
        If root = "" Then Return matches

        ' Field 4 is matched as Track and field 0 as Date in ExpectedFolderNames, so the default
        ' walk is Track, then Date.
        Dim fields = If(settings Is Nothing, DefaultFolderOrder.Split(","c).Select(Function(s) Integer.Parse(s)).ToList(),
                                             settings.FolderFields)
        foldersVisited = 0
        Dim folders = ResolveFolders(root, fields, 0, title)

        Dim candidates = CollectCandidates(folders, title)

        ' The budget is passed ByRef through Verify into GetInfo, and only real parses reduce it.
        Dim budget = MaxFilesToRead
        For Each c In candidates
            If budget <= 0 Then Exit For
            Dim m = Verify(c, title, budget)
            If m IsNot Nothing Then matches.Add(m)
        Next
        SaveCache()
        ' More confirmed names (0 to 2: track, vehicle/racer) rank first, then the smallest
        ' start-time gap.
        Return matches.OrderByDescending(Function(x) x.NameMatches).ThenBy(Function(x) x.TimeDifference).ToList()
    End Function

    ' ----- cache warming --------------------------------------------------------

    ''' <summary>Walk the archive's full folder chain and read every telemetry
    ''' file modified within the last <paramref name="maxAgeDays"/> days through
    ''' the session cache, newest first, skipping online-only files. Stops at
    ''' <paramref name="ct"/> cancellation. Files already in the cache are not
    ''' read again, so the cache fills up for later searches.</summary>
    Public Sub IndexRecent(maxAgeDays As Integer, ct As System.Threading.CancellationToken)
        Dim root = ResolveRoot()
        If root = "" Then Return
        Dim fields = If(settings Is Nothing,
                        DefaultFolderOrder.Split(","c).Select(Function(s) Integer.Parse(s)).ToList(),
                        settings.FolderFields)
        ' walk every date folder down to the file level — wide limits so we
        ' don't abort before recent days.
        Dim emptyTitle As New Rs3SessionTitle With {.Track = "", .Vehicle = "",
                                                    .Start = DateTime.MinValue}
        ' The wide cap holds for this walk only; the instance's own MaxFolders comes back after it.
        Dim folderCap = MaxFolders
        MaxFolders = 5000
        foldersVisited = 0
        Dim folders = ResolveFolders(root, fields, 0, emptyTitle)
        MaxFolders = folderCap
        Dim cutoff = DateTime.UtcNow.AddDays(-maxAgeDays)
        Dim candidates = CollectCandidates(folders, emptyTitle) _
            .Where(Function(c) c.Modified >= cutoff) _
            .OrderByDescending(Function(c) c.Modified) _
            .ToList()
        ' MaxValue so the budget never stops the walk; only cancellation or the cutoff does.
        Dim budget = Integer.MaxValue
        Dim consecutiveReads = 0
        For Each c In candidates
            If ct.IsCancellationRequested Then Exit For
            Dim f As String = Nothing
            ' XRK is preferred, then XRZ, then CSV. The first that isn't online-only is used.
            For Each p In {If(c.Xrk <> "", c.Xrk, c.Xrz), c.Csv}
                If p <> "" AndAlso Not IsOnlineOnly(p) Then f = p : Exit For
            Next
            If f Is Nothing Then Continue For
            Dim before = budget
            GetInfo(f, budget)
            ' A drop in budget shows a real parse rather than a cache hit. Saving every 10 parses
            ' limits what a cancellation or crash loses.
            If budget < before Then
                consecutiveReads += 1
                If consecutiveReads >= 10 Then
                    SaveCache()
                    consecutiveReads = 0
                End If
                ' Paced only after real reads, so runs of cache hits go through without delay.
                Threading.Thread.Sleep(40)   ' yield to other threads after a real read
            End If
        Next
        SaveCache()
    End Sub

    ''' <summary>True if the file has the OneDrive online-only flags — meaning
    ''' the content is sitting in the cloud and reading it triggers a sync
    ''' download. Cheap (one attribute lookup) and stops the panel from
    ''' freezing on megabytes of network I/O when a stray file only exists
    ''' as an online-only placeholder.</summary>
    Private Shared Function IsOnlineOnly(path As String) As Boolean
        Try
            ' Offline, RECALL_ON_OPEN, RECALL_ON_DATA_ACCESS
            Return (IO.File.GetAttributes(path) And (IO.FileAttributes.Offline Or CType(&H440000, IO.FileAttributes))) <> 0
        Catch
            ' An unreadable attribute counts as online-only, so the file is skipped rather than
            ' opened.
            Return True
        End Try
    End Function

    ''' <summary>Search the archive for sessions at the given track, regardless
    ''' of vehicle. Used by the interactive walk-up UI: the user picks a
    ''' session at the right track on the timeline, sees its vehicle in the
    ''' info panel, and corrects it with prev/next if wrong.
    ''' Returns up to <paramref name="maxResults"/> sessions, preferring those
    ''' whose telemetry names the requested track, most-recent first. <paramref name="progress"/>
    ''' is called as <c>(files-scanned, files-total, results-found)</c> after
    ''' each file so a UI can show a live status. <paramref name="readBudget"/>
    ''' is the PER-CALL cap on the number of files actually parsed (cache
    ''' hits don't count). Use a small value (e.g. 20) for live UI loops.</summary>
    Public Function FindAtTrack(title As Rs3SessionTitle, maxResults As Integer,
                                Optional progress As Action(Of Integer, Integer, Integer) = Nothing,
                                Optional readBudget As Integer = 0,
                                Optional ct As Threading.CancellationToken = Nothing) As List(Of SessionInfo)
        Dim results As New List(Of SessionInfo)
        If title Is Nothing Then Return results

        Dim root = ResolveRoot()
        SearchedRoot = root
        If root = "" Then Return results

        Dim fields = If(settings Is Nothing,
                        DefaultFolderOrder.Split(","c).Select(Function(s) Integer.Parse(s)).ToList(),
                        settings.FolderFields)
        foldersVisited = 0
        Dim folders = ResolveFolders(root, fields, 0, title)
        ' Zero or a negative value falls back to MaxFilesToRead.
        If readBudget <= 0 Then readBudget = MaxFilesToRead

        Dim candidates = CollectCandidates(folders, title) _
            .OrderByDescending(Function(c) c.Modified) _
            .ToList()

        Dim scanned = 0
        If progress IsNot Nothing Then progress(0, candidates.Count, 0)

        For Each c In candidates
            If readBudget <= 0 OrElse results.Count >= maxResults Then Exit For
            If ct.IsCancellationRequested Then Exit For
            Dim f = If(c.Xrk <> "", c.Xrk, c.Xrz)
            Dim info As SessionInfo = Nothing
            If f <> "" AndAlso XrkReader.IsAvailable Then info = GetInfo(f, readBudget)
            If info Is Nothing AndAlso c.Csv <> "" Then info = GetInfo(c.Csv, readBudget)
            ' Only sessions with a read start time and at least one crossing are kept.
            If info IsNot Nothing AndAlso info.StartTime <> DateTime.MinValue AndAlso info.Crossings.Count > 0 Then results.Add(info)
            scanned += 1
            If progress IsNot Nothing Then progress(scanned, candidates.Count, results.Count)
        Next
        SaveCache()
        ' If any result names the requested track, all others are dropped; otherwise every result
        ' is kept.
        Dim sameTrack = results.Where(Function(i) String.Equals(i.Track.Trim(), title.Track, StringComparison.OrdinalIgnoreCase)).ToList()
        If sameTrack.Count > 0 Then results = sameTrack
        Return results.OrderByDescending(Function(i) i.StartTime).Take(maxResults).ToList()
    End Function

    ' ----- time-driven discovery ------------------------------------------------

    ''' <summary>Find sessions whose telemetry overlaps the given time window —
    ''' used by the time-driven discovery flow. Reads the embedded start time
    ''' of the telemetry files in the date folders around the window and
    ''' returns those whose [StartTime, EndTime] interval overlaps
    ''' [<paramref name="videoStart"/>, <paramref name="videoEnd"/>] widened by
    ''' <paramref name="slack"/>, largest overlap first.</summary>
    Public Function FindByTime(videoStart As Date, videoEnd As Date,
                               slack As TimeSpan,
                               Optional ct As Threading.CancellationToken = Nothing) As List(Of SessionInfo)
        ' Without shifts only the unshifted window is tried.
        Return FindByTime(New Date() {videoStart}, videoEnd - videoStart, slack, Nothing, ct)
    End Function

    ''' <summary>Multi-candidate variant: each start, shifted by each of
    ''' <paramref name="shiftMinutes"/> (unshifted first), gives a window of
    ''' <paramref name="length"/>. The first window that any archive session
    ''' overlaps wins; its sessions are returned ranked by overlap with that
    ''' window, then by closeness of their start to the window's start.
    ''' Used by in-race discovery.</summary>
    Public Function FindByTime(starts As IList(Of Date), length As TimeSpan,
                               slack As TimeSpan,
                               shiftMinutes As IList(Of Integer),
                               Optional ct As Threading.CancellationToken = Nothing) As List(Of SessionInfo)
        Dim results As New List(Of SessionInfo)
        If starts Is Nothing OrElse starts.Count = 0 Then Return results
        Dim root = ResolveRoot()
        SearchedRoot = root
        If root = "" Then Return results
        Dim shifts As New List(Of Integer) From {0}
        ' Zeros are dropped so the unshifted window is tried exactly once, and always first.
        If shiftMinutes IsNot Nothing Then shifts.AddRange(shiftMinutes.Where(Function(m) m <> 0))
        ' The widest shift plus the caller's slack bounds every window tried below. For shifts {0,
        ' -60, 60} and a 2 minute slack this is 62 minutes. Max() always has a value because 0 is
        ' always in the list.
        Dim slackGlobal = TimeSpan.FromMinutes(CDbl(shifts.Select(Function(m) Math.Abs(m)).Max())) + slack
        ' Walk every date folder down to the file level via FolderFields
        ' (date field included). For each candidate date, re-run ResolveFolders
        ' with the candidate's noon start as the "title" so folder matching by
        ' date value works for non-canonical formats like "2025_12_04".
        Dim fields = If(settings Is Nothing, DefaultFolderOrder.Split(","c).Select(Function(s) Integer.Parse(s)).ToList(), settings.FolderFields)
        Dim candidatesByPath As New Dictionary(Of String, Candidate)(StringComparer.OrdinalIgnoreCase)
        ' Each start contributes the dates at its widened window's start, its own date and its
        ' widened end. For example, a 23:58 start with a 10 minute length and a 65 minute global
        ' slack also pulls in the next day's folder, because 23:58 + 10 + 65 min falls at 01:13.
        Dim candidateDates = starts.SelectMany(Function(s) {(s - slackGlobal).Date, s.Date, (s + length + slackGlobal).Date}).Distinct()
        ' The wide cap holds for these walks only; the instance's own MaxFolders comes back after them.
        Dim folderCap = MaxFolders
        For Each d In candidateDates
            Dim fakeTitle As New Rs3SessionTitle With {.Track = "", .Vehicle = "",
                                                       .Start = d.AddHours(12)}
            foldersVisited = 0
            MaxFolders = 5000
            For Each c In CollectCandidates(ResolveFolders(root, fields, 0, fakeTitle), fakeTitle)
                ' Candidates are keyed by their preferred file path, so the same folder reached
                ' through several dates' walks is kept once.
                Dim key = If(c.Xrk <> "", c.Xrk, If(c.Xrz <> "", c.Xrz, c.Csv))
                If Not candidatesByPath.ContainsKey(key) Then candidatesByPath(key) = c
            Next
        Next
        MaxFolders = folderCap
        ' Cutoff: a file last written more than 12 hours before the earliest
        ' window start (less slack) can't hold the session.
        Dim archiveCutoff = starts.Min().ToUniversalTime() - slackGlobal
        ' Read the files written closest to the first start first.
        Dim firstStartUtc = starts(0).ToUniversalTime()
        ' Modified holds UTC write times, which is why the window starts are converted with
        ' ToUniversalTime first.
        Dim candidates = candidatesByPath.Values _
            .Where(Function(c) c.Modified >= archiveCutoff.AddHours(-12)) _
            .OrderBy(Function(c) Math.Abs((c.Modified - firstStartUtc).TotalHours)) _
            .ToList()
        Dim firstStart = starts.Min() - slackGlobal
        Dim spanEnd = starts.Max() + length + slackGlobal
        Dim seen As New List(Of SessionInfo)
        ' Caps actual parses for this call. Cache hits don't consume it.
        Dim readBudget = 120
        For Each c In candidates
            If readBudget <= 0 Then Exit For
            If ct.IsCancellationRequested Then Exit For
            Dim f = If(c.Xrk <> "", c.Xrk, c.Xrz)
            Dim info As SessionInfo = Nothing
            If f <> "" AndAlso XrkReader.IsAvailable AndAlso Not IsOnlineOnly(f) Then info = GetInfo(f, readBudget)
            If info Is Nothing AndAlso c.Csv <> "" Then info = GetInfo(c.Csv, readBudget)
            If info Is Nothing OrElse info.StartTime = DateTime.MinValue OrElse info.Crossings.Count = 0 Then Continue For
            ' Pre-filter against the span covering all windows. A negative duration is treated as
            ' zero, so such a file only passes if its start lies inside the span.
            If info.StartTime <= spanEnd AndAlso
               (info.StartTime.AddSeconds(Math.Max(0, info.DurationSeconds))) >= firstStart Then
                seen.Add(info)
            End If
        Next
        SaveCache()
        Dim uniq = seen.GroupBy(Function(i) i.SourcePath, StringComparer.OrdinalIgnoreCase).Select(Function(g) g.First()).ToList()
        ' Windows are tried with shift 0 for every start, then each further shift in the given
        ' order. The first shift/start pair with any hit returns, and later windows are never
        ' looked at.
        For Each shift In shifts
            ' Shifted windows use a fixed 5 minute slack, not the caller's.
            Dim slackForShift = If(shift = 0, slack, TimeSpan.FromMinutes(5))
            For Each s In starts
                Dim candStart = s.AddMinutes(shift)
                Dim candEnd = candStart + length
                Dim hits = uniq.Where(Function(i)
                                          Dim fileEnd = i.StartTime.AddSeconds(Math.Max(0, i.DurationSeconds))
                                          Return i.StartTime <= candEnd + slackForShift AndAlso
                                                 fileEnd >= candStart - slackForShift
                                      End Function).ToList()
                If hits.Count = 0 Then Continue For
                Return hits.OrderByDescending(Function(i)
                                                  Dim fileEnd = i.StartTime.AddSeconds(Math.Max(0, i.DurationSeconds))
                                                  Dim intervalStart = If(i.StartTime > candStart, i.StartTime, candStart)
                                                  Dim intervalEnd = If(fileEnd < candEnd, fileEnd, candEnd)
                                                  ' Overlap in seconds. For example, a file spanning
                                                  ' 10:00–10:20 against a 10:15–10:45 window scores
                                                  ' 300. Files that only fall within slack score 0 and
                                                  ' are then ranked by how close their start is to the
                                                  ' window's start.
                                                  Return Math.Max(0, (intervalEnd - intervalStart).TotalSeconds)
                                              End Function).ThenBy(Function(i) Math.Abs((i.StartTime - candStart).TotalSeconds)).ToList()
            Next
        Next
        ' Reached only when no window overlaps any session, so this list is empty.
        Return results
    End Function

    ' ----- free-text search (no date/track assumption) -------------------------

    ''' <summary>Full-archive free-text search. Enumerates every telemetry file
    ''' under the root (recursive; an inaccessible folder ends the walk),
    ''' keeps those whose paths contain every query
    ''' word, and reads each hit for its real start time, newest first.
    ''' Runs on a background thread —  keep <paramref name="progress"/> cheap.</summary>
    Public Function Search(query As String, maxResults As Integer,
                           Optional progress As Action(Of Integer, Integer, Integer) = Nothing,
                           Optional ct As Threading.CancellationToken = Nothing) As List(Of SessionInfo)
        Dim results As New List(Of SessionInfo)
        Dim root = ResolveRoot()
        SearchedRoot = root
        If root = "" Then Return results

        ' An empty query gives no terms, and All over no terms is True, so every telemetry file
        ' matches.
        Dim terms = If(query, "").ToLowerInvariant().
            Split({" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim candidates = CollectEverywhere(root).
            Where(Function(c)
                      ' The full paths are searched, so folder names such as track or date count
                      ' as matches too.
                      Dim hay = (c.Xrk & " " & c.Xrz & " " & c.Csv).ToLowerInvariant()
                      Return terms.All(Function(w) hay.Contains(w))
                  End Function).
            OrderByDescending(Function(c) c.Modified).ToList()

        Dim budget = 400  ' cap per call so a long free-text query can't stall for minutes.
        Dim scanned = 0
        If progress IsNot Nothing Then progress(0, candidates.Count, 0)
        For Each c In candidates
            If budget <= 0 OrElse results.Count >= maxResults Then Exit For
            If ct.IsCancellationRequested Then Exit For
            ' Pick the best reader for the container: prefer XRK when the XRK
            ' reader is available, fall back to CSV only if XRK is missing or
            ' failed to parse.
            Dim f = If(c.Xrk <> "", c.Xrk, c.Xrz)
            Dim info As SessionInfo = Nothing
            If f <> "" AndAlso XrkReader.IsAvailable Then info = GetInfo(f, budget)
            If info Is Nothing AndAlso c.Csv <> "" Then info = GetInfo(c.Csv, budget)
            If info IsNot Nothing AndAlso info.StartTime <> DateTime.MinValue AndAlso info.Crossings.Count > 0 Then results.Add(info)
            scanned += 1
            If progress IsNot Nothing Then progress(scanned, candidates.Count, results.Count)
        Next
        SaveCache()
        Return results.OrderByDescending(Function(i) i.StartTime).Take(maxResults).ToList()
    End Function

    Private Function CollectEverywhere(root As String) As List(Of Candidate)
        Dim byBase As New Dictionary(Of String, Candidate)(StringComparer.OrdinalIgnoreCase)
        Try
            For Each path In IO.Directory.EnumerateFiles(root, "*", IO.SearchOption.AllDirectories)
                Dim ext = IO.Path.GetExtension(path).ToLowerInvariant()
                Select Case ext
                    Case ".xrk", ".xrz", ".csv"
                        ' Grouping by folder plus base name merges a session's .xrk, .xrz and .csv
                        ' into one candidate.
                        Dim basePath = IO.Path.Combine(IO.Path.GetDirectoryName(path), IO.Path.GetFileNameWithoutExtension(path))
                        Dim c As Candidate = Nothing
                        If Not byBase.TryGetValue(basePath, c) Then
                            c = New Candidate With {.BaseName = IO.Path.GetFileNameWithoutExtension(path)}
                            byBase(basePath) = c
                        End If
                        Select Case ext
                            Case ".xrk" : c.Xrk = path
                            Case ".xrz" : c.Xrz = path
                            Case ".csv" : c.Csv = path
                        End Select
                        ' Track the max mtime across the three companion files
                        Try
                            Dim m = IO.File.GetLastWriteTimeUtc(path)
                            If m > c.Modified Then c.Modified = m
                        Catch
                        End Try
                End Select
            Next
        Catch
            ' enumeration failed part-way — keep what was collected so far
        End Try
        Return byBase.Values.ToList()
    End Function

    ' ----- folder resolution ---------------------------------------------------

    ''' <summary>Recursively expand a folder path through the field hierarchy.
    ''' At each level, the candidate folder names are derived structurally
    ''' from the level's field VALUE on the title. Resolution is tiered:
    ''' exact text, then OS-sanitised form. Unmatched levels fall back to
    ''' "all subfolders" fan-out so the later levels can do the matching
    ''' even when an earlier folder uses a non-canonical spelling.</summary>
    Private Function ResolveFolders(dir As String, fields As List(Of Integer),
                                    level As Integer, title As Rs3SessionTitle) As List(Of String)
        Dim results As New List(Of String)
        ' Past the last field the folder itself is a leaf, so every returned folder sits
        ' fields.Count levels below the root.
        If level >= fields.Count Then results.Add(dir) : Return results

        Dim all As String()
        Try
            all = IO.Directory.GetDirectories(dir)
        Catch
            Return results
        End Try

        Dim expected = ExpectedFolderNames(fields(level), title)
        ' Names are compared ignoring case against the verbatim and sanitised values. On Windows,
        ' a track "Spa: GP" also matches a folder "Spa_ GP".
        Dim matched = If(expected Is Nothing, all,
                         all.Where(Function(d) expected.Contains(IO.Path.GetFileName(d), StringComparer.OrdinalIgnoreCase)).ToArray())
        ' An empty match never ends the walk: all subfolders are tried, and the
        ' child levels still bound the file set.
        If matched.Length = 0 Then matched = all
        For Each subDir In matched
            foldersVisited += 1
            ' The counter is shared across the whole recursion and reset by callers. Once it
            ' passes MaxFolders every level stops expanding, which truncates the walk depth-first.
            If foldersVisited > MaxFolders Then Exit For
            results.AddRange(ResolveFolders(subDir, fields, level + 1, title))
        Next
        Return results
    End Function

    ''' <summary>Folder names that would stand for the title's value at
    ''' <paramref name="field"/>. Dates match a few canonical spellings;
    ''' Track/Vehicle match verbatim or by the OS-sanitised name. Other
    ''' fields return Nothing (no filtering).</summary>
    Private Shared Function ExpectedFolderNames(field As Integer, title As Rs3SessionTitle) As String()
        Select Case field
            Case 4 : Return {title.Track, Sanitise(title.Track)}
            Case 2 : Return {title.Vehicle, Sanitise(title.Vehicle)}
            Case 0 : Return DateTexts(title.Start)
            Case Else : Return Nothing
        End Select
    End Function

    Private Shared Function DateTexts(d As Date) As String()
        Return {d.ToString("yyyy-MM-dd"), d.ToString("yyyyMMdd"), d.ToString("yyyy_MM_dd"),
                d.ToString("dd-MM-yyyy"), d.ToString("dd_MM_yyyy"), d.ToString("yyyy.MM.dd")}
    End Function

    ' ----- candidate collection ------------------------------------------------

    Private Shared Function Sanitise(name As String) As String
        Dim result As String = name
        For Each c In IO.Path.GetInvalidFileNameChars()
            result = result.Replace(c, "_"c)
        Next
        Return result
    End Function

    ''' <summary>
    ''' One session's companion files. Score only orders verification. Modified is the latest UTC
    ''' write time among the files present.
    ''' </summary>
    Private Class Candidate
        Public Property BaseName As String = ""
        Public Property Xrk As String = ""
        Public Property Xrz As String = ""
        Public Property Csv As String = ""
        Public Property Score As Integer
        Public Property Modified As DateTime
    End Class

    Private Function CollectCandidates(folders As List(Of String), title As Rs3SessionTitle) As List(Of Candidate)
        Dim result As New Dictionary(Of String, Candidate)(StringComparer.OrdinalIgnoreCase)
        For Each folder In folders
            Dim all As String()
            Try
                all = IO.Directory.GetFiles(folder)
            Catch
                Continue For
            End Try
            For Each full In all
                Dim ext = IO.Path.GetExtension(full).ToLowerInvariant()
                If ext <> ".xrk" AndAlso ext <> ".xrz" AndAlso ext <> ".csv" Then Continue For
                Dim baseName = IO.Path.GetFileNameWithoutExtension(full)
                ' Files sharing a base name in the same folder merge into one candidate. The same
                ' base name in different folders stays separate.
                Dim basePath = IO.Path.Combine(folder, baseName)
                Dim ex As Candidate = Nothing
                If Not result.TryGetValue(basePath, ex) Then
                    ex = New Candidate With {.BaseName = baseName}
                    result(basePath) = ex
                End If
                Select Case ext
                    Case ".xrk" : ex.Xrk = full
                    Case ".xrz" : ex.Xrz = full
                    Case ".csv" : ex.Csv = full
                End Select
                Try
                    Dim m = IO.File.GetLastWriteTimeUtc(full)
                    If m > ex.Modified Then ex.Modified = m
                Catch
                End Try
            Next
        Next

        ' Light name-based pre-score so we verify files most likely to match
        ' first. This doesn't DECIDE anything — it only orders the candidates.
        Dim dayTexts = DateTexts(title.Start)
        For Each c In result.Values
            ' An empty Track or Vehicle is found in every name (IndexOf of "" is 0), so it adds
            ' the same points to all candidates and leaves the order unchanged.
            If c.BaseName.IndexOf(title.Track, StringComparison.OrdinalIgnoreCase) >= 0 Then c.Score += 3
            If c.BaseName.IndexOf(title.Vehicle, StringComparison.OrdinalIgnoreCase) >= 0 Then c.Score += 3
            If dayTexts.Any(Function(t) c.BaseName.IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0) Then c.Score += 2
        Next
        ' Ties are broken by base name so the verification order is stable between runs.
        Return result.Values.OrderByDescending(Function(c) c.Score).ThenBy(Function(c) c.BaseName, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' ----- verification --------------------------------------------------------

    ''' <summary>Verify a candidate against the title. A CSV whose start time is
    ''' outside the tolerance rejects the candidate; otherwise a readable
    ''' XRK/XRZ decides on its own start time, else the CSV does.</summary>
    Private Function Verify(c As Candidate, title As Rs3SessionTitle, ByRef readBudget As Integer) As SessionMatch
        Dim heavy As String = If(c.Xrk <> "", c.Xrk, c.Xrz)
        Dim hasHeavy = heavy <> "" AndAlso XrkReader.IsAvailable

        Dim csvInfo As SessionInfo = Nothing
        If c.Csv <> "" Then
            csvInfo = GetInfo(c.Csv, readBudget)
            ' A CSV whose start lies outside the tolerance rejects the candidate even when an
            ' XRK/XRZ exists. A CSV that can't be read doesn't reject.
            If csvInfo IsNot Nothing AndAlso Not IsMatch(csvInfo, title) Then _
                Return Nothing
        End If

        If hasHeavy Then
            Dim heavyInfo = GetInfo(heavy, readBudget)
            ' We already checked the CSV if available; accept this heavy file
            ' purely on its own merit (overlap-with-window gating happens in
            ' the time-driven FindByTime path, not here).
            If heavyInfo IsNot Nothing Then Return If(IsMatch(heavyInfo, title), MakeMatch(heavyInfo, title), Nothing)
        End If

        If csvInfo IsNot Nothing Then Return MakeMatch(csvInfo, title)

        Return Nothing
    End Function

    Private Function IsMatch(info As SessionInfo, title As Rs3SessionTitle) As Boolean
        ' MinValue means no start time was read, so it never matches.
        If info.StartTime = Date.MinValue Then Return False
        Return (info.StartTime - title.Start).Duration() <= TimeTolerance
    End Function

    Private Shared Function MakeMatch(info As SessionInfo, title As Rs3SessionTitle) As SessionMatch
        Dim confirmed = 0
        If String.Equals(info.Track.Trim(), title.Track, StringComparison.OrdinalIgnoreCase) Then confirmed += 1
        If NameAgrees(info.Vehicle, title.Vehicle) OrElse NameAgrees(info.Racer, title.Vehicle) Then confirmed += 1
        Return New SessionMatch With {
            .Info = info, .TimeDifference = (info.StartTime - title.Start).Duration(), .NameMatches = confirmed}
    End Function

    Private Shared Function NameAgrees(a As String, b As String) As Boolean
        ' Only letters and digits count. "Team Alpha 7" and "teamalphaX" agree through the
        ' 9-character common prefix "teamalpha", while names with fewer than 3 such characters
        ' never agree.
        Dim na = New String((If(a, "")).Where(AddressOf Char.IsLetterOrDigit).ToArray()).ToLowerInvariant()
        Dim nb = New String((If(b, "")).Where(AddressOf Char.IsLetterOrDigit).ToArray()).ToLowerInvariant()
        If na.Length < 3 OrElse nb.Length < 3 Then Return False
        If na.Contains(nb) OrElse nb.Contains(na) Then Return True
        Dim n = Math.Min(na.Length, nb.Length)
        ' Both loops are bounded by the shorter name, so neither can index past either string.
        Dim suffix = 0 : While suffix < n AndAlso na(na.Length - 1 - suffix) = nb(nb.Length - 1 - suffix) : suffix += 1 : End While
        Dim prefix = 0 : While prefix < n AndAlso na(prefix) = nb(prefix) : prefix += 1 : End While
        Return suffix >= 5 OrElse prefix >= 5
    End Function

    ' ----- SessionInfo cache (re-reading a gigabyte .xrk is expensive) ---------

    Private Shared ReadOnly CacheGate As New Object()
    ''' <summary>
    ''' Keyed by "path|length|last-write ticks" and shared across all instances under CacheGate.
    ''' </summary>
    Private Shared cache As Dictionary(Of String, SessionInfo)
    Private Shared cacheDirty As Boolean

    Private Shared Function CachePath() As String
        Return IO.Path.Combine(IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TalvaLin"),
            "session_index.json")
    End Function

    Private Shared Sub EnsureCacheLoaded()
        SyncLock CacheGate
            ' The cache is shared by every instance and loaded only once per process.
            If cache IsNot Nothing Then Exit Sub
            ' Entries are copied into a case-insensitive dictionary because a deserialised
            ' dictionary uses the default ordinal comparer, and path keys must match regardless of
            ' case. A missing or corrupt cache file leaves the cache empty, and the next save
            ' overwrites it.
            cache = New Dictionary(Of String, SessionInfo)(StringComparer.OrdinalIgnoreCase)
            Try
                If IO.File.Exists(CachePath()) Then
                    Dim loaded = JsonSerializer.Deserialize(Of Dictionary(Of String, SessionInfo))(IO.File.ReadAllText(CachePath()))
                    If loaded IsNot Nothing Then
                        For Each kv In loaded : cache(kv.Key) = kv.Value : Next
                    End If
                End If
            Catch
            End Try
        End SyncLock
    End Sub

    Private Shared Sub SaveCache()
        SyncLock CacheGate
            If cache Is Nothing OrElse Not cacheDirty Then Exit Sub
            Try
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(CachePath()))
                IO.File.WriteAllText(CachePath(), JsonSerializer.Serialize(cache))
                ' The dirty flag is cleared only after a successful write, so a failed save is
                ' retried on the next call.
                cacheDirty = False
            Catch
            End Try
        End SyncLock
    End Sub

    Friend Shared Function GetInfo(file As String, ByRef readBudget As Integer) As SessionInfo
        EnsureCacheLoaded()
        Dim info As IO.FileInfo
        Try
            info = New IO.FileInfo(file)
            If Not info.Exists Then Return Nothing
        Catch
            Return Nothing
        End Try
        ' The key includes size and last-write ticks, so a file that has been rewritten misses the
        ' cache and is parsed again.
        Dim key = $"{file}|{info.Length}|{info.LastWriteTimeUtc.Ticks}"
        SyncLock CacheGate
            Dim hit As SessionInfo = Nothing
            If cache.TryGetValue(key, hit) Then Return hit
        End SyncLock
        ' The budget drops for every real read, including one that returns Nothing. A Nothing
        ' result is not cached, so an unreadable file costs a read on every call.
        readBudget -= 1
        ' The parse runs outside CacheGate so a slow read doesn't block cache lookups on other
        ' threads.
        Dim result = If(info.Extension.ToLowerInvariant() = ".csv", CsvSessionReader.ReadSessionInfo(file), XrkReader.ReadSessionInfo(file))
        If result IsNot Nothing Then
            SyncLock CacheGate
                cache(key) = result : cacheDirty = True
            End SyncLock
        End If
        Return result
    End Function

End Class
