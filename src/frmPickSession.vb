Imports System.IO
Imports System.Threading

''' <summary>
''' Asks which session a video was recorded at.
''' First offers the newest sessions at the chosen track. A search box looks
''' through every session by driver, track, date or vehicle (not only the
''' newest ones), a Show older button goes back further, and Browse for file
''' steps outside the database altogether so any file can be used.
''' </summary>
Public Class frmPickSession
    Inherits Form

    ''' <summary>Searches the session database. progress reports
    ''' (filesDone, filesTotal, sessionsFound) while it works. query is the
    ''' search words (blank for the newest sessions); the result is newest
    ''' first.</summary>
    Public Delegate Function SessionLoader(query As String, maxResults As Integer,
                                           progress As Action(Of Integer, Integer, Integer),
                                           ct As CancellationToken) As List(Of SessionInfo)

    Friend Const FirstBatch As Integer = 30

    ' The shape each control column takes, as shares of the usable width.
    Private Shared ReadOnly ColumnShares() As Double = {0.15, 0.27, 0.14, 0.1, 0.13, 0.07, 0.12}

    Private sessions As List(Of SessionInfo)
    Private ReadOnly loader As SessionLoader
    Private ReadOnly recordedStart As DateTime?
    Private cancelSearch As CancellationTokenSource
    Private moreRounds As Integer = 0
    Private lastQuery As String = ""

    Private ReadOnly lblTitle As New Label()
    Private ReadOnly lblHelp As New Label()
    Private ReadOnly lblRecorded As New Label() With {.AutoEllipsis = True}
    Private ReadOnly txtSearch As New TextBox()
    Private ReadOnly btnSearch As Button
    Private ReadOnly btnOlder As Button
    Private ReadOnly btnBrowse As Button
    Private ReadOnly lst As New ListView()
    Private ReadOnly lblStatus As New Label()
    Private ReadOnly btnOk As Button
    Private ReadOnly btnCancel As Button

    ''' <summary>The session the driver selected, or Nothing for none.</summary>
    Public ReadOnly Property SelectedSession As SessionInfo
        Get
            If lst.SelectedIndices.Count = 0 Then Return Nothing
            Dim index As Integer = lst.SelectedIndices(0)
            ' An index outside sessions gives Nothing rather than an exception.
            If index >= 0 AndAlso index < sessions.Count Then Return sessions(index)
            Return Nothing
        End Get
    End Property

    ''' <param name="initial">The newest sessions at the chosen track.</param>
    ''' <param name="trackName">The chosen track, for the help line.</param>
    ''' <param name="loader">Searches the whole session database; Nothing to
    ''' offer only the Browse route.</param>
    ''' <param name="recordedStart">When the video was recorded, per the file,
    ''' so the closest session can get pre-selected; Nothing for no hint.</param>
    Public Sub New(initial As List(Of SessionInfo), trackName As String,
                   loader As SessionLoader, recordedStart As DateTime?)
        ' A Nothing list is treated as empty.
        sessions = If(initial, New List(Of SessionInfo)())
        Me.loader = loader
        Me.recordedStart = recordedStart

        Dim field As Color = Color.FromArgb(18, 30, 44)
        Dim muted As Color = Color.FromArgb(167, 183, 198)

        Text = "Which session is this video of?"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = True
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(11, 21, 32)
        ForeColor = Color.White
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        ' AutoScaleMode is None, so every size is scaled by hand. At 144 DPI the scale is 1.5
        ' and 820 by 560 becomes 1230 by 840.
        Dim scale As Single = DeviceDpiOf(Me) / 96.0F
        ClientSize = New System.Drawing.Size(CInt(820.0F * scale), CInt(560.0F * scale))
        MinimumSize = New System.Drawing.Size(CInt(680.0F * scale), CInt(420.0F * scale))

        lblTitle.Text = "Which session is this video of?"
        lblTitle.Font = New Font("Segoe UI", 15, FontStyle.Bold)

        Dim hint As String = If(String.IsNullOrWhiteSpace(trackName), "",
                                $" It starts with the newest {trackName} sessions.")
        lblHelp.Text = "Choose the session this video recorded." & hint &
                       " To look further back, type a driver, track or date (for example Harper, or 2023) and press Search, or browse for the file."
        lblHelp.Font = New Font("Segoe UI", 9.5F)
        lblHelp.ForeColor = muted

        txtSearch.Font = New Font("Segoe UI", 10)
        txtSearch.BackColor = field
        txtSearch.ForeColor = Color.White
        txtSearch.BorderStyle = BorderStyle.FixedSingle
        Dim searchHint As New ToolTip()
        searchHint.SetToolTip(txtSearch, "Search all sessions: driver, track or date")
        ' Enter is the box's own key, so the accept button doesn't take it first.
        AddHandler txtSearch.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        AddHandler txtSearch.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              StartSearch()
                                          End If
                                      End Sub

        btnSearch = MakeButton("Search", False)
        btnOlder = MakeButton("Show older", False)
        btnBrowse = MakeButton("Browse for file...", False)
        AddHandler btnSearch.Click, Sub() StartSearch()
        AddHandler btnOlder.Click, Sub() ShowOlder()
        AddHandler btnBrowse.Click, Sub() BrowseForFile()
        ' Without a loader only Browse for file works.
        btnSearch.Enabled = loader IsNot Nothing
        btnOlder.Enabled = loader IsNot Nothing

        lst.View = View.Details
        lst.FullRowSelect = True
        lst.HideSelection = False
        lst.MultiSelect = False
        lst.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lst.BorderStyle = BorderStyle.None
        lst.BackColor = field
        lst.ForeColor = Color.White
        lst.Font = New Font("Segoe UI", 10)
        lst.Columns.Add("Track", 150)
        lst.Columns.Add("Started", 180)
        lst.Columns.Add("Driver", 130)
        lst.Columns.Add("Vehicle", 100)
        lst.Columns.Add("Type", 130)
        lst.Columns.Add("Laps", 60, HorizontalAlignment.Right)
        lst.Columns.Add("Fastest lap", 90, HorizontalAlignment.Right)
        AddHandler lst.SizeChanged, Sub() FitColumns()
        AddHandler lst.DoubleClick, Sub()
                                        ' A double-click accepts only when a row is selected.
                                        If lst.SelectedIndices.Count > 0 Then DialogResult = DialogResult.OK
                                    End Sub

        lblStatus.Font = New Font("Segoe UI", 9)
        lblStatus.ForeColor = Color.FromArgb(150, 165, 180)

        btnOk = MakeButton("Use this session", True)
        btnCancel = MakeButton("Cancel", False)
        btnOk.DialogResult = DialogResult.OK
        btnCancel.DialogResult = DialogResult.Cancel
        AcceptButton = btnOk
        CancelButton = btnCancel

        lblRecorded.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        lblRecorded.ForeColor = Color.FromArgb(255, 176, 32)
        lblRecorded.Visible = recordedStart.HasValue
        If recordedStart.HasValue Then
            lblRecorded.Text = String.Format("This video was recorded at about {0:h:mm tt} on {1:ddd d MMM yyyy} (by this computer's clock).",
                                             recordedStart.Value, recordedStart.Value)
        End If

        Controls.AddRange(New Control() {lblTitle, lblRecorded, lblHelp, txtSearch, btnSearch,
                                     btnOlder, btnBrowse, lst, lblStatus, btnOk, btnCancel})

        AddHandler Me.Resize, Sub() LayoutControls()
        LayoutControls()

        Populate(True)
        SetStatus($"{sessions.Count} sessions shown.")
    End Sub

    ''' <summary>Keeps the dialog tidy as it is resized, at any screen size or
    ''' DPI setting.</summary>
    Private Sub LayoutControls()
        ' With no client area there is nothing to lay out, and the arithmetic below would give
        ' negative widths.
        If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return
        Dim f As Single = DeviceDpiOf(Me) / 96.0F
        Dim margin As Integer = CInt(24 * f)
        Dim gap As Integer = CInt(8 * f)
        Dim w As Integer = ClientSize.Width
        Dim h As Integer = ClientSize.Height

        lblTitle.SetBounds(margin, CInt(14 * f), w - 2 * margin, CInt(34 * f))
        ' When the recorded-time line shows, everything below it moves down by 26 scaled
        ' pixels.
        Dim recH As Integer = If(recordedStart.HasValue, CInt(26 * f), 0)
        lblRecorded.SetBounds(margin, CInt(50 * f), w - 2 * margin, CInt(24 * f))
        lblHelp.SetBounds(margin, CInt(50 * f) + recH, w - 2 * margin, CInt(46 * f))

        Dim barY As Integer = CInt(100 * f) + recH
        Dim barHeight As Integer = CInt(30 * f)
        Dim browseW As Integer = CInt(140 * f)
        Dim olderW As Integer = CInt(110 * f)
        Dim searchW As Integer = CInt(86 * f)

        Dim x As Integer = w - margin - browseW
        btnBrowse.SetBounds(x, barY, browseW, barHeight)
        x -= gap + olderW
        btnOlder.SetBounds(x, barY, olderW, barHeight)
        x -= gap + searchW
        btnSearch.SetBounds(x, barY, searchW, barHeight)
        ' The search box takes the width left of the Search button, but never less than 120
        ' scaled pixels.
        txtSearch.Width = Math.Max(CInt(120 * f), x - gap - margin)
        txtSearch.Left = margin
        ' Centres the box in the button bar, since its height comes from its font.
        txtSearch.Top = barY + (barHeight - txtSearch.Height) \ 2

        Dim listTop As Integer = barY + barHeight + gap
        Dim buttonBand As Integer = CInt(100 * f)
        ' The list fills the height above the band kept for the status line and bottom
        ' buttons, with at least 80 scaled pixels.
        lst.SetBounds(margin, listTop, w - 2 * margin, Math.Max(CInt(80 * f), h - listTop - buttonBand))
        lblStatus.SetBounds(margin, lst.Bottom + CInt(6 * f), w - 2 * margin, CInt(22 * f))

        Dim buttonY As Integer = h - CInt(52 * f)
        btnOk.SetBounds(margin, buttonY, CInt(170 * f), CInt(36 * f))
        btnCancel.SetBounds(margin + CInt(182 * f), buttonY, CInt(110 * f), CInt(36 * f))
        FitColumns()
    End Sub

    ''' <summary>Sets the columns to their share of a full-width list, which
    ''' uses all the space at any screen width yet still shrinks below it when
    ''' the window goes narrow, so nothing is squeezed off screen.</summary>
    Private Sub FitColumns()
        ' The shares apply only while there is exactly one share per column.
        If lst.Columns.Count <> ColumnShares.Length Then Return
        ' The scroll bar width is reserved so the columns still fit when the vertical scroll
        ' bar shows.
        Dim available As Integer = lst.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 2
        ' Below 200 px the columns keep their current widths.
        If available < 200 Then Return
        For i As Integer = 0 To ColumnShares.Length - 1
            ' The shares add up to 0.98, leaving a little spare. At 800 px available the
            ' widths are 120, 216, 112, 80, 104, 56 and 96.
            lst.Columns(i).Width = CInt(available * ColumnShares(i))
        Next
    End Sub

    Private Sub SetStatus(text As String)
        If Not IsDisposed Then lblStatus.Text = text
    End Sub

    ''' <summary>Refills the list. selectBest pre-selects the session closest
    ''' in time to the video; otherwise the first entry is selected.</summary>
    Private Sub Populate(selectBest As Boolean)
        lst.BeginUpdate()
        lst.Items.Clear()
        For Each s As SessionInfo In sessions
            Dim row As New ListViewItem(s.Track)
            row.SubItems.Add(s.StartTime.ToString("ddd d MMM yyyy  h:mm tt"))
            row.SubItems.Add(s.Racer)
            row.SubItems.Add(s.Vehicle)
            row.SubItems.Add(s.SessionType)
            ' One less than the number of laps, floored at zero for an empty list. For
            ' example, 12 laps show as 11.
            row.SubItems.Add(Math.Max(0, s.Laps.Count - 1).ToString())
            row.SubItems.Add(FastestLapText(s))
            lst.Items.Add(row)
        Next
        lst.EndUpdate()
        FitColumns()
        If sessions.Count > 0 Then
            Dim index As Integer = 0
            If selectBest AndAlso recordedStart IsNot Nothing Then
                ' Duration makes the gap absolute, so sessions before and after the recording
                ' time compare fairly. The strict < keeps the first of equal gaps, which is
                ' the newer one since the list is newest first.
                Dim smallest As TimeSpan = TimeSpan.MaxValue
                For i As Integer = 0 To sessions.Count - 1
                    Dim gap As TimeSpan = (sessions(i).StartTime - recordedStart.Value).Duration()
                    If gap < smallest Then
                        smallest = gap
                        index = i
                    End If
                Next
            End If
            ' Rows are added in the same order as sessions, so row index i is sessions(i).
            ' SelectedSession relies on this.
            lst.Items(index).Selected = True
            lst.EnsureVisible(index)
        End If
    End Sub

    ''' <summary>The fastest timed lap of this session, the first and last
    ''' laps not counting. Blank when no lap had a usable time.</summary>
    Private Shared Function FastestLapText(s As SessionInfo) As String
        Dim best As Double = Double.MaxValue
        For Each lap In s.Laps
            ' Only laps that are neither first nor last, and longer than 10 seconds, count.
            ' With 5 laps, indices 1 to 3 qualify; with fewer than 3 laps none do, and the
            ' cell is blank.
            If lap.Index >= 1 AndAlso lap.Index + 1 < s.Laps.Count AndAlso
               lap.DurationSeconds > 10 AndAlso lap.DurationSeconds < best Then
                best = lap.DurationSeconds
            End If
        Next
        ' best is still Double.MaxValue only when no lap qualified.
        If best <> Double.MaxValue Then Return OverlayRenderer.FormatLapTime(best)
        Return ""
    End Function

    ''' <summary>Runs the search box: start the hunt again from the newest.</summary>
    Private Sub StartSearch()
        ' A new search starts again from the first page.
        moreRounds = 0
        RunLoad(txtSearch.Text.Trim())
    End Sub

    ''' <summary>Goes back a page: more of the newest for a blank search,
    ''' otherwise a wider spread of matches.</summary>
    Private Sub ShowOlder()
        ' Show older repeats the last search run, not any unsearched text now in the box.
        moreRounds += 1
        RunLoad(lastQuery)
    End Sub

    ''' <summary>Disables the action buttons while a search runs, so it cannot
    ''' be started twice, and shows a busy cursor.</summary>
    Private Sub SetBusy(busy As Boolean)
        btnSearch.Enabled = Not busy AndAlso loader IsNot Nothing
        btnOlder.Enabled = Not busy AndAlso loader IsNot Nothing
        ' Browse is disabled as well. Since Browse also sets busy, a search and a file read
        ' never run together.
        btnBrowse.Enabled = Not busy
        Cursor = If(busy, Cursors.AppStarting, Cursors.Default)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        Try
            ' Stops a running search when the dialog closes. Any error from cancelling is
            ' ignored because the form is going away.
            cancelSearch?.Cancel()
        Catch
        End Try
        MyBase.OnFormClosed(e)
    End Sub

    Private Shared Function MakeButton(text As String, primary As Boolean) As Button
        Dim b As New Button() With {
            .Text = text,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .UseVisualStyleBackColor = False
        }
        If primary Then
            b.BackColor = Color.FromArgb(245, 158, 11)
            b.ForeColor = Color.Black
            b.FlatAppearance.BorderColor = Color.FromArgb(245, 158, 11)
        Else
            b.BackColor = Color.FromArgb(33, 48, 64)
            b.ForeColor = Color.White
            b.FlatAppearance.BorderColor = Color.FromArgb(60, 80, 100)
        End If
        Return b
    End Function

    ''' <summary>Searches for the given words (blank for the newest sessions),
    ''' on a background task so the dialog stays usable and a stalled drive
    ''' cannot hang the app. A newer search cancels this one.</summary>
    Private Async Sub RunLoad(query As String)
        If loader Is Nothing Then Return
        lastQuery = query
        ' Page sizes grow with each Show older round. A blank search asks for 30, then 130,
        ' then 230 sessions; a worded search asks for 200, then 400, then 600 matches.
        Dim maxResults As Integer = If(query = "", FirstBatch + 100 * moreRounds, 200 + 200 * moreRounds)
        ' Cancelling the previous token makes its RunLoad stop at the token check once its
        ' task ends.
        cancelSearch?.Cancel()
        cancelSearch = New CancellationTokenSource()
        Dim token As CancellationToken = cancelSearch.Token
        SetBusy(True)
        SetStatus(If(query = "", "Looking for older sessions...", $"Searching for ""{query}""..."))

        Dim lastUpdate As Long = 0
        Dim finished As Boolean = False
        Dim report = CType(
            Sub(filesDone As Integer, filesTotal As Integer, sessionsFound As Integer)
                Dim now As Long = Environment.TickCount
                ' Progress updates are throttled to one per 200 ms. The final report, where
                ' filesDone reaches filesTotal, always gets through so the last count is
                ' shown.
                If now - lastUpdate < 200 AndAlso filesDone < filesTotal Then Return
                lastUpdate = now
                ' BeginInvoke needs a window handle. The Try below covers the form closing
                ' between this check and the call.
                If IsDisposed OrElse Not IsHandleCreated Then Return
                Try
                    ' The loader runs inside Task.Run, so this callback may run off the UI
                    ' thread. The label is only updated through BeginInvoke.
                    BeginInvoke(CType(Sub()
                                          ' Checked again on the UI thread, so a superseded
                                          ' search cannot overwrite the status of the one that
                                          ' replaced it, and a late report cannot overwrite this
                                          ' search's final status.
                                          If token.IsCancellationRequested OrElse finished Then Return
                                          SetStatus($"Reading sessions... {sessionsFound} found " &
                                                     $"({filesDone} of {filesTotal} files)")
                                      End Sub, Action))
                Catch
                End Try
            End Sub, Action(Of Integer, Integer, Integer))

        Dim found As List(Of SessionInfo)
        Try
            ' Any exception from the loader is treated the same as a Nothing result: the
            ' search failed.
            found = Await Task.Run(Function() loader(query, maxResults, report, token))
        Catch
            found = Nothing
        End Try
        finished = True
        ' A cancelled run returns before SetBusy(False) and before touching the list. The
        ' newer search that cancelled it owns the buttons, status and list from here on.
        If IsDisposed OrElse token.IsCancellationRequested Then Return
        SetBusy(False)
        If found Is Nothing Then
            SetStatus("The search failed.")
            Return
        End If
        ' The results replace the whole list, including any file added through Browse.
        sessions = found
        ' Searches and the first blank page pre-select the session closest to the video. A
        ' Show older page of the newest sessions selects its first row instead.
        Populate(query <> "" OrElse moreRounds = 0)
        If found.Count = 0 Then
            SetStatus(If(query = "", "No sessions found.",
                         $"Nothing matched ""{query}"". Try fewer words, or browse for the file."))
        Else
            SetStatus($"{found.Count} sessions shown." &
                      If(query = "", " Press Show older for more.", ""))
        End If
    End Sub

    ''' <summary>Steps outside the database: any session file can be picked.
    ''' The chosen file becomes the first entry in the list.</summary>
    Private Async Sub BrowseForFile()
        Using open As New OpenFileDialog()
            open.Title = "Choose a session file"
            open.Filter = "AiM session files|*.xrk;*.xrz;*.csv|All files|*.*"
            If open.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim fileName As String = open.FileName
            SetBusy(True)
            SetStatus("Reading the file...")
            Dim chosen As SessionInfo = Nothing
            Try
                chosen = Await Task.Run(Function() As SessionInfo
                                            ' Only a .csv extension goes to the CSV reader.
                                            ' Everything else, including files picked under All
                                            ' files, goes to the XRK reader.
                                            If String.Equals(Path.GetExtension(fileName), ".csv",
                                                             StringComparison.OrdinalIgnoreCase) Then
                                                Return CsvSessionReader.ReadSessionInfo(fileName)
                                            End If
                                            Return XrkReader.ReadSessionInfo(fileName)
                                        End Function)
            Catch
                chosen = Nothing
            End Try
            ' If the dialog closed while the file was being read, nothing more is done.
            If IsDisposed Then Return
            SetBusy(False)
            If chosen Is Nothing Then
                SetStatus("That file couldn't be read as a session.")
                MessageBox.Show(Me, "That file couldn't be read as an AiM session." &
                                vbCrLf & vbCrLf & fileName, "Choose a session file",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Make sure the chosen file is in the list as the first entry.
            sessions = sessions.Where(Function(x) Not String.Equals(x.SourcePath, chosen.SourcePath,
                                      StringComparison.OrdinalIgnoreCase)).ToList()
            sessions.Insert(0, chosen)
            ' Passing False selects the first row, which is the chosen file.
            Populate(False)
            SetStatus($"Chosen: {Path.GetFileName(fileName)}")
        End Using
    End Sub

End Class
