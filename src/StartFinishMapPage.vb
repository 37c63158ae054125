''' <summary>
''' The map page of the start/finish flow: a whole-session map the user clicks to mark
''' the start/finish line. The click is checked against the session - the vehicle must
''' really cross a line there - and the wizard reads the chosen point. The mapping itself
''' is <see cref="MapView"/>.
''' </summary>
Partial Public Class StartFinishMapPage
    Inherits UserControl

    Private ReadOnly data As TelemetryData
    ''' <summary>
    ''' Nothing when no point is saved yet. OnSizeChanged then centres on the logger's line or on
    ''' the whole track instead.
    ''' </summary>
    Private ReadOnly existing As StartFinishPoint

    Private ReadOnly providerButtons As New Dictionary(Of MapProvider, Button)
    ''' <summary>
    ''' Set once the map has first had a usable size, so later resizes never re-centre or re-check
    ''' the saved point.
    ''' </summary>
    Private started As Boolean

    ''' <summary>The clicked point, read by the wizard when the page's Next button
    ''' moves on, and whether it is a valid one (the vehicle really crosses its line
    ''' there).</summary>
    Public Property SelectedLat As Double
    Public Property SelectedLon As Double
    Public ReadOnly Property IsValid As Boolean

    ''' <summary>Raised when the selection changes, so the wizard knows whether Next may
    ''' be pressed.</summary>
    Public Event SelectionChanged()

    ''' <param name="session">The loaded session; nothing to draw without one.</param>
    ''' <param name="existingPoint">The point saved for the session already, drawn for
    ''' a change; <c>Nothing</c> places it fresh.</param>
    Public Sub New(session As TelemetryData, existingPoint As StartFinishPoint)

        data = session
        existing = existingPoint
        BackColor = frmSyncAssistant.BackDark
        ForeColor = Color.White
        Font = New Font("Segoe UI", 9.5F)

        ' Size the chrome to the screen's scale, so it is not too small on a
        ' high-DPI monitor.
        Dim S = Function(px As Integer) CInt(px * DeviceDpiOf(Me) / 96)
        ' S scales design pixels by the monitor DPI, for example S(40) at 144 DPI gives 60.
        toolbar.Height = S(40)
        toolbar.Padding = New Padding(0, 0, 0, S(6))
        lblStatus.Height = S(34)
        lblStatus.Padding = New Padding(S(2), S(6), 0, 0)

        ' A pick-list buys nothing with one source left, so show it only with a choice
        Dim providers = SatelliteTiles.AvailableProviders()
        ' With one source or none, providerButtons stays empty and UseProvider has no button to
        ' highlight.
        If providers.Count > 1 Then
            toolbar.Controls.Add(New Label With {.Text = "Imagery", .AutoSize = True,
                                                .ForeColor = frmSyncAssistant.TextMuted, .Margin = New Padding(0, S(8), S(8), 0)})
            For Each provider In providers
                Dim choice = ToolButton(SatelliteTiles.DisplayName(provider), S)
                choice.Margin = New Padding(0)
                Dim at = provider
                AddHandler choice.Click, Sub() UseProvider(at)
                providerButtons(provider) = choice
                toolbar.Controls.Add(choice)
            Next
            ' The last control is the final provider button. Its wider right margin sets the
            ' provider group apart from the buttons that follow.
            toolbar.Controls(toolbar.Controls.Count - 1).Margin = New Padding(0, 0, S(20), 0)
        End If
        Dim fitButton = ToolButton("Whole track", S)
        AddHandler fitButton.Click, Sub()
                                        FitPath()
                                        ' The tool buttons never take focus (TabStop False), so
                                        ' focus goes back to the map for its keyboard use.
                                        map.Focus()
                                    End Sub
        toolbar.Controls.Add(fitButton)
        ' Centre on the blue dashed guide (the logger's own line).
        ' One lap's line is not worth a button
        If session.LapStarts.Count > 1 Then
            Dim lineButton = ToolButton("AiM's line", S)
            AddHandler lineButton.Click, Sub()
                                             ' AimPoint stays unset when PositionAt fails, and
                                             ' then this button only refocuses the map.
                                             If map.AimPoint.HasValue Then map.CentreOn(map.AimPoint.Value.Item1, map.AimPoint.Value.Item2, 19)
                                             map.Focus()
                                         End Sub
            toolbar.Controls.Add(lineButton)
        End If
        Dim pathCheck As New CheckBox With {.Text = "Show the vehicle's path", .Checked = True,
            .AutoSize = True, .ForeColor = Color.White, .Margin = New Padding(S(14), S(8), 0, 0)}
        AddHandler pathCheck.CheckedChanged, Sub()
                                                 map.ShowPath = pathCheck.Checked
                                                 map.Invalidate()
                                                 map.Focus()
                                             End Sub
        toolbar.Controls.Add(pathCheck)
        Dim zoomIn = ZoomButton("+", S)
        Dim zoomOut = ZoomButton("−", S)
        AddHandler zoomIn.Click, Sub()
                                     map.ZoomBy(1)
                                     map.Focus()
                                 End Sub
        AddHandler zoomOut.Click, Sub()
                                      map.ZoomBy(-1)
                                      map.Focus()
                                  End Sub
        ' The zoom buttons sit on top of the map, so the Resize handler keeps them pinned to its
        ' top-right corner.
        map.Controls.Add(zoomIn)
        map.Controls.Add(zoomOut)
        AddHandler map.Resize, Sub()
                                   Dim m = S(10)
                                   zoomIn.Location = New Point(map.ClientSize.Width - zoomIn.Width - m, m)
                                   zoomOut.Location = New Point(zoomIn.Left, zoomIn.Bottom + S(4))
                               End Sub
        ' Docking lays out the last-added control first, so the toolbar and status strip take
        ' their edges and the Fill map, added first, gets what is left.
        Controls.Add(map)
        Controls.Add(lblStatus)
        Controls.Add(toolbar)

        ' Draw the session's track from every second sample, leaving out samples
        ' without a position
        map.Path = session.Samples.Where(Function(sm, i) i Mod 2 = 0 AndAlso (sm.Lat <> 0 OrElse sm.Lon <> 0)).Select(Function(sm) (sm.Lat, sm.Lon)).ToArray()
        ' The logger's own start/finish line, for guidance only; it is never saved.
        Dim aimLat, aimLon As Double
        ' LapStarts(1) needs at least two entries, which is why the button above has the same
        ' condition.
        If session.LapStarts.Count > 1 AndAlso LineCrossings.PositionAt(session, session.LapStarts(1), aimLat, aimLon) Then
            map.AimPoint = (aimLat, aimLon)
        End If

        ' Pick the preferred imagery source and draw it.
        UseProvider(SatelliteTiles.PreferredProvider(), False)
        ' The initial source is passed with remember False so the default is not written back to
        ' the settings as a user choice.
        AddHandler map.PointClicked, AddressOf OnPointClicked
        AddHandler map.ProviderUnavailable, AddressOf OnProviderUnavailable
    End Sub

    ''' <summary>Esri's token falls over often enough that it happens - step in with
    ''' Google.</summary>
    Private Sub OnProviderUnavailable(p As MapProvider)

        If SatelliteTiles.AvailableProviders().Contains(MapProvider.Google) Then
            ' Not remembered, so a temporary fallback does not replace the saved preference.
            ' Without Google, only the message changes and the map keeps the failed source.
            UseProvider(MapProvider.Google, False)
            SetStatus("Esri's imagery isn't available right now (its access key has expired), " &
                      "so Google's is shown instead.", frmSyncAssistant.TextMuted)
            Return
        End If
        SetStatus("Esri's imagery isn't available right now (its access key has expired). " &
                  "Go back to use the Race Studio method, or update TalvaLin.", frmSyncAssistant.TextMuted)
    End Sub

    Private Shared Function ToolButton(text As String, s As Func(Of Integer, Integer)) As Button

        Dim b = New Button With {.Text = text, .AutoSize = True, .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Padding = New Padding(s(8), s(2), s(8), s(2)), .Margin = New Padding(0, 0, s(8), 0),
            .BackColor = frmSyncAssistant.FieldBack, .ForeColor = Color.White, .UseVisualStyleBackColor = False,
            .Cursor = Cursors.Hand, .TabStop = False}
        b.FlatAppearance.BorderColor = frmSyncAssistant.FieldBorder
        Return b
    End Function

    ''' <summary>A square zoom button, dark like the tool buttons.</summary>
    Private Shared Function ZoomButton(text As String, s As Func(Of Integer, Integer)) As Button

        Dim b = New Button With {.Text = text, .Size = New Size(s(36), s(36)), .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 14, FontStyle.Bold),
            .BackColor = frmSyncAssistant.FieldBack, .ForeColor = Color.White, .UseVisualStyleBackColor = False,
            .Cursor = Cursors.Hand, .TabStop = False, .Padding = Padding.Empty}
        b.FlatAppearance.BorderColor = frmSyncAssistant.FieldBorder
        Return b
    End Function

    ''' <summary>Draw this imagery source and show it as the one in hand. The buttons
    ''' on the tool bar say which is active.</summary>
    ''' <param name="remember">Write the choice to the app's settings.</param>
    Private Sub UseProvider(p As MapProvider, Optional remember As Boolean = True)

        map.Provider = p
        For Each kv In providerButtons
            Dim active = kv.Key = p
            kv.Value.BackColor = If(active, frmSyncAssistant.Accent, frmSyncAssistant.FieldBack)
            kv.Value.ForeColor = If(active, Color.Black, Color.White)
            kv.Value.FlatAppearance.BorderColor = If(active, frmSyncAssistant.Accent, frmSyncAssistant.FieldBorder)
        Next
        If remember Then SatelliteTiles.RememberProvider(p)
        map.Focus()  ' for the keyboard
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)

        MyBase.OnSizeChanged(e)
        ' Centre on the existing point as soon as the map has a size to centre in, once
        If started OrElse map.Width < 50 OrElse map.Height < 50 Then Return
        started = True
        If existing IsNot Nothing Then
            map.CentreOn(existing.Lat, existing.Lon, 19.5)
            ' The saved point is checked against this session like a fresh click. It sets IsValid
            ' and raises SelectionChanged, so a point the vehicle never crosses here starts out
            ' invalid.
            OnPointClicked(existing.Lat, existing.Lon)
        ElseIf map.AimPoint.HasValue Then
            map.CentreOn(map.AimPoint.Value.Item1, map.AimPoint.Value.Item2, 19)
            SetStatus("Click on the painted start/finish line.", frmSyncAssistant.TextMuted)
        Else
            FitPath()
            SetStatus("Zoom in on the start/finish line and click on it.", frmSyncAssistant.TextMuted)
        End If
    End Sub

    ''' <summary>Fit the whole of the drawn track in view.</summary>
    Private Sub FitPath()

        ' The path is empty when no sample has a position. Min and Max would throw on an empty
        ' sequence.
        If map.Path.Length = 0 Then Return
        ' Item1 is latitude and Item2 is longitude: FitTo takes the latitude range first, then the
        ' longitude range.
        map.FitTo((From p In map.Path Select p.Item1).Min(), (From p In map.Path Select p.Item1).Max(),
                  (From p In map.Path Select p.Item2).Min(), (From p In map.Path Select p.Item2).Max())
    End Sub

    ''' <summary>Set the status line's text and colour.</summary>
    Private Sub SetStatus(text As String, colour As Color)

        lblStatus.Text = text
        lblStatus.ForeColor = colour
    End Sub

    ''' <summary>A point was clicked. The point the wizard keeps is one the vehicle
    ''' really drives over - on one of the lines it crosses - so the message says
    ''' plainly whether the vehicle crosses its line there in that very session.</summary>
    Private Sub OnPointClicked(lat As Double, lon As Double)

        Const tick = ChrW(&H2714)
        Const cross = ChrW(&H2716)
        Dim miss = LineCrossings.NearestDistanceMetres(data, lat, lon)
        ' Crossings are searched only within 30 m of the driven path. Farther clicks get an empty
        ' list.
        Dim crossings = If(miss <= 30, LineCrossings.Find(data, lat, lon), New List(Of LineCrossing))
        map.Marker = (lat, lon)
        ' The marker is drawn even for a rejected click. MarkerOk only sets how it is shown.
        map.MarkerOk = crossings.Count > 0
        map.Invalidate()
        If miss > 30 Then
            ' F0 rounds the distance, so 42.6 m shows as "43 m".
            SetStatus($"{cross}  That's {miss:F0} m from where the vehicle went. Click on the track, on the start/finish line.", frmSyncAssistant.Bad)
            ' SelectedLat and SelectedLon are left as they were on a rejected click, so they can
            ' hold an earlier valid point. Check IsValid before reading them.
            _IsValid = False
        ElseIf crossings.Count = 0 Then
            SetStatus($"{cross}  The vehicle never crosses a line there in this session.", frmSyncAssistant.Bad)
            _IsValid = False
        Else
            SetStatus($"{tick}  The vehicle crosses this line {crossings.Count} time{If(crossings.Count = 1, "", "s")}. Check it sits on the painted line.", frmSyncAssistant.Good)
            SelectedLat = lat
            SelectedLon = lon
            _IsValid = True
        End If
        ' Raised on every click, valid or not, so the wizard can also turn Next off.
        RaiseEvent SelectionChanged()
    End Sub

End Class
