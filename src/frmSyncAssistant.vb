Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices

''' <summary>
''' The guided step sequencer that hosts the sync wizards. It supplies the whole shell:
''' a dark header over a row of numbered step badges (a badge goes solid with a check
''' behind each completed step, ringed on the current one; the track lines between them
''' warm once passed), a narration + checks panel, a row of option links, and a footer
''' of Cancel/Back/Next — so a wizard frame only fills a content slot (a video, the result
''' cards) via <see cref="SetContent"/>. Placed beside the recording video by
''' <see cref="VideoArea"/>, and <see cref="Relayout"/> resizes it to its content — a fixed
''' width for the compact frames, centered over the owner while the wide result cards are
''' shown, kept on screen through every placement.
''' </summary>
Public Class frmSyncAssistant

    ' Dark palette of the assistant shell, used by both wizards and their frames.
    Public Shared ReadOnly BackDark As Color = Color.FromArgb(11, 21, 32)
    Public Shared ReadOnly BarDark As Color = Color.FromArgb(16, 29, 43)
    Public Shared ReadOnly TextMuted As Color = Color.FromArgb(167, 183, 198)
    Public Shared ReadOnly TextDim As Color = Color.FromArgb(120, 135, 150)
    Public Shared ReadOnly Accent As Color = Color.FromArgb(245, 158, 11)
    Public Shared ReadOnly FieldBack As Color = Color.FromArgb(33, 48, 64)
    Public Shared ReadOnly FieldBorder As Color = Color.FromArgb(60, 80, 100)
    Public Shared ReadOnly Good As Color = Color.FromArgb(102, 187, 106)
    Public Shared ReadOnly Bad As Color = Color.FromArgb(239, 108, 98)

    ' Dark title bar: DWMWA_USE_IMMERSIVE_DARK_MODE (20); older Windows 10 builds only
    ' know the attribute as 19.
    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function

    Public Sub New()
        Text = "Sync assistant"
        StartPosition = FormStartPosition.Manual
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        KeyPreview = True ' so video-navigation keys can be forwarded via ForwardKey
        BackColor = BackDark
        ForeColor = Color.White
        Font = New Font("Segoe UI", 10)
        AutoScaleMode = AutoScaleMode.None ' fixed pixels, DPI handled by the S() helper
        DoubleBuffered = True
        MinimumSize = New Size(S(420), S(260))
        ClientSize = New Size(S(520), S(320))

        header.Height = S(58)
        header.BackColor = BackDark
        AddHandler header.Paint, AddressOf PaintHeader

        footer.Height = S(62)
        footer.BackColor = BarDark
        AddHandler footer.Paint, Sub(s, e)
                                     Using line As New Pen(FieldBack)
                                         e.Graphics.DrawLine(line, 0, 0, footer.Width, 0)
                                     End Using
                                 End Sub

        btnCancel = MakeButton("Cancel", False)
        btnBack = MakeButton("Back", False)
        btnNext = MakeButton("Next", True)
        AddHandler btnCancel.Click, Sub() RaiseEvent CancelRequested()
        AddHandler btnBack.Click, Sub() backAction?.Invoke()
        AddHandler btnNext.Click, Sub() nextAction?.Invoke()
        footer.Controls.AddRange({btnCancel, btnBack, btnNext})
        AddHandler footer.Resize, Sub() LayoutFooter()

        body.BackColor = BackDark
        body.Controls.AddRange({lblTitle, lblBody, lblChecks, pnlContent, flpOptions})
        AddHandler body.Resize, Sub() LayoutBody()

        ' Docking runs from the last added control, so header takes the top first, footer the
        ' bottom next, and body fills what remains. Keep this order.
        Controls.Add(body)
        Controls.Add(footer)
        Controls.Add(header)
        ' Enter clicks Next, but only while it is visible and enabled.
        AcceptButton = btnNext
        ' The user repositioned the compact window: remember it, do not let the next
        ' placement drift it back.
        AddHandler Me.Move, Sub() StickToUserPosition()
    End Sub
    Private stepIndex As Integer
    Private ReadOnly Shared StepNames() As String = {"Session", "Find the line", "Start/finish line"}

    ' Logical pixel to DPI-scaled pixel (96 DPI = 1).
    Private Function S(px As Integer) As Integer
        ' Example: at 144 DPI, S(24) = 24 * 144 / 96 = 36 pixels. The sizes set in the constructor
        ' use the DPI the form has at that moment.
        Return CInt(px * DeviceDpiOf(Me) / 96)
    End Function

    ''' <summary>Switch steps: a clean slate with the new title, the Cancel button only.</summary>
    Public Sub ShowStep(index As Integer, title As String, Optional wideLayout As Boolean = False)
        ' The resets are batched. Relayout runs once after ResumeLayout.
        SuspendLayout()
        stepIndex = index
        wide = wideLayout
        lblTitle.Text = title
        lblBody.Text = ""
        lblChecks.Text = ""
        ' This disposes the previous step's content.
        SetContent(Nothing)
        ' The previous step's links are disposed with their own fonts, not only removed.
        For Each link As Control In flpOptions.Controls.Cast(Of Control)().ToArray()
            link.Font.Dispose()
            link.Dispose()
        Next
        nextAction = Nothing
        backAction = Nothing
        btnNext.Visible = False
        btnBack.Visible = False
        btnCancel.Visible = True
        btnCancel.Text = "Cancel"
        header.Invalidate() ' repaint the step badges: checks behind the done ones, ring on this one
        ResumeLayout()
        Relayout()
    End Sub

    ' The narration, the recording status and the inline errors — wrapped text.
    Public Sub SetBody(text As String)
        lblBody.Text = text
        Relayout()
    End Sub

    Public Sub SetChecks(text As String)
        lblChecks.Text = text
        Relayout()
    End Sub

    ''' <summary>
    ''' The content slot — the frame's video or result cards. Its own height by default,
    ''' stretching over the leftover height when <c>fill</c> is set (the result cards).
    ''' </summary>
    Public Sub SetContent(c As Control, Optional fill As Boolean = False)
        If content IsNot Nothing Then
            pnlContent.Controls.Remove(content)
            ' The previous content is disposed when it is replaced.
            content.Dispose()
        End If
        content = c
        contentFills = fill
        If c IsNot Nothing Then pnlContent.Controls.Add(c)
        Relayout()
    End Sub

    ''' <summary>A clickable option link in the step flow.</summary>
    Public Function AddOption(text As String, onClick As Action) As LinkLabel
        Dim link As New LinkLabel With {
            .Text = text, .AutoSize = True, .Font = New Font("Segoe UI", 9.5F),
            .LinkColor = Color.FromArgb(255, 190, 80), .ActiveLinkColor = Color.White,
            .VisitedLinkColor = Color.FromArgb(255, 190, 80),
            .LinkBehavior = LinkBehavior.HoverUnderline, .Margin = New Padding(0, 0, S(22), S(4))}
        AddHandler link.LinkClicked, Sub() onClick()
        flpOptions.Controls.Add(link)
        Relayout()
        Return link
    End Function

    ''' <summary>The forward button — its action, label, and whether it is enabled now.</summary>
    Public Function SetNext(text As String, onClick As Action, Optional enabled As Boolean = True) As Button
        nextAction = onClick
        btnNext.Text = text
        ' Passing Nothing hides Next. The Enter key then does nothing either.
        btnNext.Visible = onClick IsNot Nothing
        ' Toggling Enabled restyles the button through its EnabledChanged handler.
        btnNext.Enabled = enabled
        LayoutFooter()
        Return btnNext
    End Function

    ''' <summary>Enable or (with Nothing) hide the Back button of the footer.</summary>
    Public Sub SetBack(onClick As Action)
        backAction = onClick
        btnBack.Visible = onClick IsNot Nothing
        LayoutFooter()
    End Sub

    ''' <summary>Hide the Cancel button of the footer.</summary>
    Public Sub HideCancel()
        btnCancel.Visible = False
        LayoutFooter()
    End Sub

    ''' <summary>Actually close — Cancel just raises an event so the owning tool can tear the wizard down.</summary>
    Public Sub CloseForGood()
        ' This lets OnFormClosing pass the close through instead of turning it into
        ' CancelRequested.
        closingForGood = True
        Close()
    End Sub

    ''' <summary>The pressed key, offered to the face first before navigating.</summary>
    Public Property ForwardKey As Func(Of Keys, Boolean)
    ''' <summary>
    ''' Raised by the Cancel button, Esc, and a user close. The window itself stays open.
    ''' </summary>
    Public Event CancelRequested()

    ' The screen area of the recording video, supplied by the owner; the compact window
    ' is placed beside it.
    Public Property VideoArea As Func(Of Rectangle)

    ' Outer margin of the body and the footer.
    Private ReadOnly Property Pad As Integer
        Get
            Return S(24)
        End Get
    End Property

    ' Everything between the header badges and the footer buttons: narration, checks,
    ' content and option flow are laid out from the top with their natural height (sibling
    ' controls, no panel borders); a filling content takes the leftover height, the options
    ' wrap to the available width.
    Private Sub LayoutBody()
        ' Never narrower than S(200). In the compact form at 96 DPI the width is 520 - 48 = 472.
        Dim contentW As Integer = Math.Max(S(200), body.ClientSize.Width - 2 * Pad)
        Dim gap As Integer = S(10)
        Dim top As Integer = S(14)
        ' One gap of S(10) between any two sections.
        For Each l In {lblTitle, lblBody, lblChecks}
            Dim h As Integer = TextHeight(l, contentW)
            ' Empty labels are hidden and take no gap.
            l.Visible = h > 0
            If h <> 0 Then
                l.SetBounds(Pad, top, contentW, h)
                top += h + gap
            End If
        Next
        Dim optionsH As Integer = OptionsHeight(contentW)
        flpOptions.Visible = optionsH > 0
        Dim bottom As Integer = body.ClientSize.Height - Pad
        If content Is Nothing Then
            pnlContent.Visible = False
        Else
            pnlContent.Visible = True
            ' Example: bottom 576, top 100, options 30 gives 576 - 100 - 40 = 436. The result
            ' never drops below S(80), even if it then overlaps the options.
            Dim contentH As Integer = If(contentFills,
                Math.Max(S(80), bottom - top - If(optionsH > 0, optionsH + gap, 0)), content.Height)
            pnlContent.SetBounds(Pad, top, contentW, contentH)
            content.SetBounds(0, 0, contentW, contentH)
            top += contentH + gap
        End If
        If optionsH > 0 Then flpOptions.SetBounds(Pad, top, contentW, optionsH)
    End Sub

    ' Next and Back are right-aligned, Back immediately left of Next; Cancel sits on the
    ' left.
    Private Sub LayoutFooter()
        Dim bh As Integer = S(36)
        ' Example at 96 DPI: (62 - 36) \ 2 = 13 px from the top.
        Dim top As Integer = (footer.Height - bh) \ 2
        Dim x As Integer = footer.ClientSize.Width - Pad
        ' Next is laid out first so it is rightmost, and Back goes 10 px to its left.
        For Each btn In {btnNext, btnBack}
            If btn.Visible Then
                ' At least S(96) wide, otherwise the text width plus 36 px of padding.
                Dim w As Integer = Math.Max(S(96), TextRenderer.MeasureText(btn.Text, btn.Font).Width + S(36))
                x -= w : btn.SetBounds(x, top, w, bh) : x -= S(10)
            End If
        Next
        btnCancel.SetBounds(Pad, top, Math.Max(S(96), TextRenderer.MeasureText(btnCancel.Text, btnCancel.Font).Width + S(36)), bh)
    End Sub

    ' The footer buttons' actions, set per step.
    Private nextAction, backAction As Action
    Private content As Control ' the slot content, disposed when it is replaced
    Private contentFills As Boolean
    Private wide As Boolean ' the wide result cards: the window is centered over the owner
    Private placedWide As Boolean? ' the last placement had this (compact/wide) form, Nothing = not placed yet
    Private compactOffset As Point? ' the compact window's offset from the video's top right corner
    Private placing As Boolean
    Private closingForGood As Boolean ' CloseForGood: the next closing is not a user Cancel

    ''' <summary>The natural height of a label at the available width.</summary>
    Private Function TextHeight(l As Label, w As Integer) As Integer
        ' Empty text yields 0, so the section is skipped in both layouts.
        Return If(String.IsNullOrEmpty(l.Text), 0, l.GetPreferredSize(New Size(w, 0)).Height)
    End Function

    ' The option flow wraps to the available width thanks to AutoSize = False.
    Private Function OptionsHeight(w As Integer) As Integer
        Return If(flpOptions.Controls.Count = 0, 0, flpOptions.GetPreferredSize(New Size(w, 0)).Height)
    End Function

    ' The height the narration column would need with every section shown, used to size
    ' the compact window (a filling content stretches over the leftover height).
    Private Function NaturalBodyHeight(w As Integer) As Integer
        Dim gap As Integer = S(10)
        Dim h As Integer = S(14)
        For Each n In {TextHeight(lblTitle, w), TextHeight(lblBody, w), TextHeight(lblChecks, w),
                       If(content Is Nothing OrElse contentFills, 0, content.Height), OptionsHeight(w)}
            If n > 0 Then h += n + gap
        Next
        ' Removes the gap after the last section and adds the bottom margin. Example: title 32,
        ' body 40, options 25 gives 14 + 42 + 50 + 35 - 10 + 24 = 155.
        Return h - gap + Pad
    End Function

    Private Sub PaintHeader(sender As Object, e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        Dim badge As Integer = S(24)
        Dim cy As Integer = header.Height \ 2
        Dim x As Integer = Pad
        Using cFont As New Font("Segoe UI", 9, FontStyle.Bold),
            lbl As New Font("Segoe UI", 9.5F), lblBold As New Font("Segoe UI", 9.5F, FontStyle.Bold)
            For i = 0 To StepNames.Length - 1
                ' An index past the last step marks every badge done and rings none.
                Dim done As Boolean = i < stepIndex ' step already passed, badge with check
                Dim current As Boolean = i = stepIndex ' step just worked on, badge with ring
                Dim box As New Rectangle(x, cy - badge \ 2, badge, badge)
                If done Then
                    Using br As New SolidBrush(Accent)
                        g.FillEllipse(br, box)
                    End Using
                    TextRenderer.DrawText(g, "✔", cFont, box, Color.Black, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                ElseIf current Then
                    Using pn As New Pen(Accent, CSng(S(2)))
                        g.DrawEllipse(pn, box)
                    End Using
                    TextRenderer.DrawText(g, (i + 1).ToString, cFont, box, Accent, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                Else
                    Using pn As New Pen(FieldBorder, CSng(S(2)))
                        g.DrawEllipse(pn, box)
                    End Using
                    TextRenderer.DrawText(g, (i + 1).ToString, cFont, box, TextDim, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                End If
                x += badge + S(8)
                Dim lf As Font = If(current, lblBold, lbl)
                Dim sz As Size = TextRenderer.MeasureText(g, StepNames(i), lf)
                TextRenderer.DrawText(g, StepNames(i), lf, New Point(x, cy - sz.Height \ 2),
                    If(current OrElse done, Color.White, TextDim))
                x += sz.Width + S(10)
                ' No track follows the last badge.
                If i < StepNames.Length - 1 Then
                    ' track to the next step: warm once passed, dark as long as not
                    Using pn As New Pen(If(done, Accent, FieldBorder), CSng(S(2)))
                        g.DrawLine(pn, x, cy, x + S(26), cy)
                    End Using
                    ' Skips the 26 px track plus a 10 px gap before the next badge.
                    x += S(26) + S(10)
                End If
            Next
        End Using
        Using pn As New Pen(FieldBack)
            g.DrawLine(pn, 0, header.Height - 1, header.Width, header.Height - 1)
        End Using
    End Sub

    Private Function MakeButton(text As String, primary As Boolean) As Button
        Dim b As New Button With {.Text = text, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .UseVisualStyleBackColor = False, .Cursor = Cursors.Hand, .Visible = False}
        StyleButton(b, primary)
        AddHandler b.EnabledChanged, Sub() StyleButton(b, primary)
        Return b
    End Function

    ' Primary fills with the accent, disabled a bleached amber (it still says what
    ' waits); secondary is a field-dark box.
    Private Shared Sub StyleButton(btn As Button, primary As Boolean)
        If primary AndAlso btn.Enabled Then
            btn.BackColor = Accent : btn.ForeColor = Color.Black : btn.FlatAppearance.BorderColor = Accent
        ElseIf primary Then
            btn.BackColor = Color.FromArgb(70, 60, 40) : btn.ForeColor = Color.FromArgb(150, 140, 120)
            btn.FlatAppearance.BorderColor = Color.FromArgb(90, 78, 50)
        Else
            btn.BackColor = FieldBack : btn.ForeColor = Color.White : btn.FlatAppearance.BorderColor = FieldBorder
        End If
    End Sub

    ' One fill colour over the text / combo boxes, so the fields do not stand out from
    ' the dialog.
    Public Shared Sub StyleField(c As Control)
        c.BackColor = FieldBack
        c.ForeColor = Color.White
        c.Font = New Font("Segoe UI", 10)
        If TypeOf c Is TextBox Then CType(c, TextBox).BorderStyle = BorderStyle.FixedSingle
        If TypeOf c Is ComboBox Then
            Dim cb As ComboBox = CType(c, ComboBox)
            cb.FlatStyle = FlatStyle.Flat
            ' DrawItem is raised only in an owner-draw mode.
            cb.DrawMode = DrawMode.OwnerDrawFixed ' the dropdown list stays in the dark palette too, no white pop-up
            cb.ItemHeight = cb.Font.Height + 8
            AddHandler cb.DrawItem, Sub(s, e)
                                        ' The accent highlight is applied to list items only. The
                                        ' edit portion (ComboBoxEdit) keeps the field colour.
                                        Dim fill As Color = If((e.State And DrawItemState.Selected) <> 0 AndAlso
                                                               (e.State And DrawItemState.ComboBoxEdit) = 0,
                                                               Accent, FieldBack)
                                        Using br As New SolidBrush(fill) : e.Graphics.FillRectangle(br, e.Bounds) : End Using
                                        ' Index is -1 when there is no item to draw, so only the
                                        ' background is filled.
                                        If e.Index >= 0 Then
                                            Dim r As Rectangle = e.Bounds : r.Inflate(-4, 0)
                                            ' Vertically centred, selected list items in black on the accent
                                            TextRenderer.DrawText(e.Graphics, cb.GetItemText(cb.Items(e.Index)), cb.Font, r,
                                                                  If((e.State And DrawItemState.Selected) <> 0 AndAlso (e.State And DrawItemState.ComboBoxEdit) = 0,
                                                                     Color.Black, Color.White), TextFormatFlags.VerticalCenter)
                                        End If
                                    End Sub
        End If
    End Sub

    ' Dark title bar (see DwmSetWindowAttribute above).
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Try
            Dim v As Integer = 1
            ' A non-zero HRESULT means the attribute was refused, so 19 is tried.
            Dim hr As Integer = DwmSetWindowAttribute(Handle, 20, v, 4)
            If hr <> 0 Then DwmSetWindowAttribute(Handle, 19, v, 4) ' older Windows 10
        Catch
        End Try
    End Sub

    ' Esc asks to cancel; space, page and arrow keys are offered to ForwardKey first,
    ' unless a text or combo box has the focus.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' With a text or combo box focused, these keys stay with the field for editing.
        If TypeOf ActiveControl IsNot TextBoxBase AndAlso TypeOf ActiveControl IsNot ComboBox AndAlso
           ForwardKey IsNot Nothing Then
            Select Case keyData
                Case Keys.Space, Keys.PageUp, Keys.PageDown, Keys.Left, Keys.Right, Keys.Up, Keys.Down
                    ' The key is consumed only if ForwardKey returns True. Otherwise it takes its
                    ' normal path, such as Space clicking the focused button. Modified keys like
                    ' Shift+Left carry modifier bits in keyData and are never forwarded.
                    If ForwardKey.Invoke(keyData) Then Return True
            End Select
        End If
        ' Esc is handled even while a field has focus.
        If keyData = Keys.Escape Then
            RaiseEvent CancelRequested()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ' X, Alt+F4 or the window menu close: the owner is asked via CancelRequested instead
    ' of closing; CloseForGood closes for real.
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only user closes are intercepted. Owner closing, application exit and Windows shutdown
        ' close normally.
        If Not closingForGood AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            RaiseEvent CancelRequested()
        Else
            MyBase.OnFormClosing(e)
        End If
    End Sub

    ' The video's area, else the owner's bounds, else the primary screen's work area.
    Private Function VideoAreaNow() As Rectangle
        ' Falls back to the owner's bounds, then to the primary screen's work area.
        Return If(VideoArea Is Nothing,
               If(Owner Is Nothing, Screen.PrimaryScreen.WorkingArea, Owner.Bounds), VideoArea.Invoke())
    End Function

    ' Sizes the compact window to its content, places the window when its form (compact or
    ' wide) changed, then lays out body and footer.
    Private Sub Relayout()
        ' Setting ClientSize below raises Resize and Move. The placing flag stops those handlers
        ' from re-entering here or recording a user offset. Calls that arrive after the form is
        ' disposed do nothing.
        If placing OrElse IsDisposed Then Return
        If Not wide Then
            ' The compact form keeps a fixed width and takes the height of its content.
            Dim compactW As Integer = S(520)
            ' Example at 96 DPI: 58 header + 62 footer + 155 body = 275, so the client height
            ' becomes 275. The minimum is 220.
            Dim wantH As Integer = header.Height + footer.Height + NaturalBodyHeight(compactW - 2 * Pad)
            Dim target As New Size(compactW, Math.Max(S(220), wantH))
            If ClientSize <> target Then
                placing = True
                ClientSize = target
                placing = False
            End If
        End If
        ' Placement happens only on the first visible layout or when the form switches between
        ' compact and wide. Content changes within one form resize the window in place, so it does
        ' not jump.
        If Visible AndAlso (placedWide Is Nothing OrElse placedWide.Value <> wide) Then Place()
        LayoutBody()
        LayoutFooter()
    End Sub

    ' Positions the window: the wide form centered over the owner, the compact one beside
    ' the video, always inside the work area.
    Private Sub Place()
        ' Place must reset this flag even if it throws, which is why the Finally exists. Otherwise
        ' Relayout, OnResize and the offset tracking would stay off for good.
        placing = True ' suppresses Relayout, OnResize and the move tracking while placing
        Try
            Dim va As Rectangle = VideoAreaNow()
            Dim sc As Rectangle = Screen.FromRectangle(va).WorkingArea
            If wide Then
                ' The result cards: as large as fits, centered over the owner.
                Dim ww As Integer = Math.Min(S(1060), sc.Width - S(40))
                Dim wh As Integer = Math.Min(S(760), sc.Height - S(40))
                Size = New Size(ww, wh)
                ' Centered on the owner if there is one, otherwise on the video area.
                Dim win As Rectangle = If(Owner IsNot Nothing, Owner.Bounds, va)
                ' Example: owner at left 100, width 1600, window 1060 wide gives left = 100 + 270
                ' = 370.
                Location = New Point(win.Left + (win.Width - ww) \ 2,
                         win.Top + (win.Height - wh) \ 2)
            Else
                ' At the remembered offset if it fits on screen, else right of the owner,
                ' else left of it, else at the right edge.
                Dim preferred As Point = If(compactOffset Is Nothing, Point.Empty,
                          New Point(va.Right + compactOffset.Value.X, va.Top + compactOffset.Value.Y))
                Dim win As Rectangle = If(Owner IsNot Nothing, Owner.Bounds, va)
                ' The remembered offset is used only if the whole window still fits inside the
                ' work area. Otherwise the fallbacks apply and the offset is kept for later.
                If compactOffset IsNot Nothing AndAlso sc.Contains(New Rectangle(preferred, Size)) Then
                    Location = preferred ' keep the remembered position
                ElseIf sc.Right - win.Right >= Width Then
                    ' Flush with the owner's right edge, top-aligned with the video.
                    Location = New Point(win.Right, va.Top) ' flush right of the window
                ElseIf win.Left - sc.Left >= Width Then
                    Location = New Point(win.Left - Width, va.Top) ' mirrored: left of the window
                Else
                    ' Right-aligned to whichever is further right, the video's edge or the
                    ' screen's edge. The clamp below then pulls it back into the work area.
                    Location = New Point(Math.Max(va.Right - Width, sc.Right - Width), va.Top)
                End If
            End If
            ' Clamp every placement into the work area the dialog may never slide off screen.
            Dim b As Rectangle = Bounds
            ' Example: work area 0..1920, left 1700, width 520 gives min(1700, 1400) = 1400. A
            ' window wider than the work area aligns to sc.Left because Max wins.
            Dim x As Integer = Math.Max(sc.Left, Math.Min(b.Left, sc.Right - b.Width))
            Dim y As Integer = Math.Max(sc.Top, Math.Min(b.Top, sc.Bottom - b.Height))
            Location = New Point(x, y)
            ' Recording the form here is what stops Relayout from placing the window again.
            placedWide = wide
        Finally
            placing = False
        End Try
    End Sub

    ' The first placement, before the window is shown.
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' This first placement runs before the window is visible, so Relayout would skip it.
        Place()
    End Sub

    ' Once shown, size the window to its content.
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Relayout()
    End Sub

    ' A resize lays the body out again, not while the window is being placed.
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Place and Relayout lay out the body themselves once placing ends.
        If placing Then Return
        LayoutBody()
    End Sub

    ' A move by the user of the placed compact window is remembered as an offset from the
    ' video's top right corner; later placements restore that position.
    Private Sub StickToUserPosition()
        ' Only user moves of the compact window, after it has been placed and while it is visible,
        ' count. Moves caused by Place and Relayout arrive with placing set.
        If placing OrElse wide OrElse Not Visible OrElse placedWide Is Nothing Then Return
        Dim va As Rectangle = VideoAreaNow()
        ' Example: video right edge 1200, top 100, window at (1220, 150) gives an offset of (20,
        ' 50). Later placements put the window at va.Right + 20, va.Top + 50.
        compactOffset = New Point(Left - va.Right, Top - va.Top)
    End Sub

End Class
