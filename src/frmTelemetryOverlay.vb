Imports System.Runtime.InteropServices

''' <summary>
''' The borderless window that draws the telemetry overlay over the game.
''' It is non-activating, so the game never loses input focus. Drag it anywhere
''' with the left mouse button; any edge or corner resizes it, always at a locked
''' aspect ratio. Right-click anywhere on it to open the style dialog.
''' </summary>
Partial Public Class frmTelemetryOverlay
    Inherits Form

    ''' <summary>
    ''' Raised once a drag finishes, with the form's top-left corner in screen
    ''' coordinates -- so the owner can remember where the overlay sits.
    ''' </summary>
    Public Event DragCompleted(finalScreenLocation As Point)

    ''' <summary>
    ''' Raised when the user right-clicks the overlay, asking for the style dialog
    ''' -- so there's no extra chrome in the corner to disturb the telemetry.
    ''' </summary>
    Public Event SettingsRequested()

    ' WS_EX_NOACTIVATE keeps the form from being activated by a click;
    ' WS_EX_LAYERED is needed to draw per-pixel alpha via UpdateLayeredWindow.
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    ''' <summary>
    ''' UpdateLayeredWindow values: ULW_ALPHA makes it blend through BlendFunction, and
    ''' AC_SRC_ALPHA tells it the source bitmap carries its own per-pixel alpha.
    ''' </summary>
    Private Const ULW_ALPHA As Integer = &H2
    Private Const AC_SRC_OVER As Byte = 0
    Private Const AC_SRC_ALPHA As Byte = 1

    '======================================================================
    '  Layered-window interop for drawing the overlay with per-pixel alpha.
    '======================================================================

    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeSize
        Public Width As Integer
        Public Height As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativePoint
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Pack 1 keeps this at the four bytes the native BLENDFUNCTION expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure BlendFunction
        Public BlendOp As Byte
        Public BlendFlags As Byte
        Public SourceConstantAlpha As Byte
        Public AlphaFormat As Byte
    End Structure

    ''' <summary>
    ''' SetLastError lets a failed call's reason be read through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UpdateLayeredWindow(ByVal hwnd As IntPtr, ByVal hdcDst As IntPtr, ByRef pptDst As NativePoint, ByRef psize As NativeSize, ByVal hdcSrc As IntPtr, ByRef pptSrc As NativePoint, ByVal crKey As Integer, ByRef pblend As BlendFunction, ByVal dwFlags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' A DC from GetDC has to go back through ReleaseDC with the same window handle.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' A DC from CreateCompatibleDC is freed with DeleteDC, not ReleaseDC.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Private Shared Function CreateCompatibleDC(ByVal hDC As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteDC(ByVal hdc As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns the object that was selected before; it has to be selected back before the new
    ''' one can be deleted.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Private Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    ' Latest telemetry + session clock to draw, pushed in by the owner.
    Private data As TelemetryData
    Private sessionTime As Double
    ' Set once the owner's free-version cap has been reached. The overlay
    ' draws an end-of-trial marker.
    Private trialLimitReached As Boolean
    ' Level of detail chosen from the right-click menu.
    Private styleValue As New OverlaySettings()
    ' Set once UpdateLayeredWindow proves missing; the last frame is then painted in OnPaint.
    Private layeredMissing As Boolean
    Private painted As Bitmap

    ' Edge-drag state: which grip is being dragged, the form rectangle when the
    ' drag began, and that rectangle's aspect so a resize never distorts the HUD.
    Private Enum Grip
        None
        Left
        Right
        Top
        Bottom
        TopLeft
        TopRight
        BottomLeft
        BottomRight
    End Enum

    Private isDragging As Boolean = False
    Private dragStartFormLocation As Point
    Private dragStartMouseScreen As Point
    ' Width of the resize band along each edge/corner. The overlay resizes only by
    ' dragging an edge or corner -- the middle belongs to move, not resize.
    Private Const GripWidth As Integer = 10
    Private activeGrip As Grip = Grip.None
    Private resizeStartBounds As Rectangle

    Public Sub New()
        ' Manual start position lets the location the owner sets stand.
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TabStop = False
        Cursor = Cursors.SizeAll
        ' 300 x 188 is the starting size; the aspect ratio follows the size.
        Size = New Size(300, 188)
    End Sub

    ''' <summary>
    ''' The level-of-detail settings to draw with. Assigning it redraws the
    ''' overlay. Populated from the right-click style menu.
    ''' </summary>
    Public Property Style As OverlaySettings
        Get
            Return styleValue
        End Get
        Set(ByVal value As OverlaySettings)
            ' Assigning Nothing falls back to default settings, so the getter never returns
            ' Nothing.
            styleValue = If(value, New OverlaySettings())
            Redraw()
        End Set
    End Property

    ''' <summary>
    ''' The largest / smallest width (in pixels) the overlay can be resized
    ''' to by dragging an edge or corner. Can be set by the owner.
    ''' </summary>
    Public Property MaxWidth As Integer = 2000
    ''' <summary>
    ''' Default lower bound; the owner can change MinimumWidth instead.
    ''' </summary>
    Public Const MinWidth As Integer = 170
    Public Property MinimumWidth As Integer = MinWidth

    ''' <summary>
    ''' Raised once an edge/corner resize finishes, with the form's new screen
    ''' bounds -- so the owner can remember the overlay's size and position.
    ''' </summary>
    Public Event ResizeCompleted(finalBounds As Rectangle)

    ''' <summary>Which grip the point falls on: an edge/corner resizes, the interior moves.</summary>
    Private Function GripAt(ByVal p As Point) As Grip
        ' Bands are inclusive: at width 300, X <= 10 is the left band and X >= 290 the right.
        Dim onLeft As Boolean = p.X <= GripWidth
        Dim onRight As Boolean = p.X >= Width - GripWidth
        Dim onTop As Boolean = p.Y <= GripWidth
        Dim onBottom As Boolean = p.Y >= Height - GripWidth

        ' Corners are tested before single edges, so a point in two bands always picks the
        ' corner.
        If onLeft AndAlso onTop Then Return Grip.TopLeft
        If onRight AndAlso onTop Then Return Grip.TopRight
        If onLeft AndAlso onBottom Then Return Grip.BottomLeft
        If onRight AndAlso onBottom Then Return Grip.BottomRight
        If onLeft Then Return Grip.Left
        If onRight Then Return Grip.Right
        If onTop Then Return Grip.Top
        If onBottom Then Return Grip.Bottom
        Return Grip.None
    End Function

    'Get the right cursor according to the edge/corner being resized
    Private Shared Function CursorFor(ByVal g As Grip) As Cursor
        Select Case g
            Case Grip.Left, Grip.Right : Return Cursors.SizeWE
            Case Grip.Top, Grip.Bottom : Return Cursors.SizeNS
            Case Grip.TopLeft, Grip.BottomRight : Return Cursors.SizeNWSE
            Case Grip.TopRight, Grip.BottomLeft : Return Cursors.SizeNESW
            Case Else : Return Cursors.SizeAll
        End Select
    End Function

    ' Dragging is the default pointer everywhere; holding the left button down
    ' moves the overlay from any part of it, and dragging an edge or corner resizes
    ' it instead -- always at a locked aspect ratio. A right-click asks the owner
    ' to show the style menu. The ultimate goal is a box that doesn't get in the way,
    ' and that doesn't obstruct the game's
    ' own interface elements.
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            ' Screen coordinates, because client coordinates shift as the form moves under the
            ' pointer.
            dragStartMouseScreen = MousePosition
            activeGrip = GripAt(e.Location)       'which facet of the form is being interacted with? middle=move, edges=resize
            If activeGrip = Grip.None Then
                ' Interior: move the overlay.
                isDragging = True
                dragStartFormLocation = Location
            Else                                                    ' Edge/corner: resize.
                ' Every resize step is computed from this snapshot, not the current bounds, so
                ' rounding never builds up and the aspect stays that of the drag's start.
                resizeStartBounds = Bounds
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' An active resize wins over a move; the two are never both set by one press.
        If activeGrip <> Grip.None Then
            ResizeTo(MousePosition)
        ElseIf isDragging Then
            Dim mouse As Point = MousePosition
            Location = New Point(dragStartFormLocation.X + (mouse.X - dragStartMouseScreen.X), dragStartFormLocation.Y + (mouse.Y - dragStartMouseScreen.Y))
        Else
            ' Not dragging: show the resize cursor when hovering over a grip.
            Cursor = CursorFor(GripAt(e.Location))
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' The right button is checked first, so a right-click never ends a drag or resize.
        If e.Button = MouseButtons.Right Then
            RaiseEvent SettingsRequested()
        ElseIf activeGrip <> Grip.None Then
            ' The grip is cleared before raising the event, so a handler sees the overlay
            ' idle.
            activeGrip = Grip.None
            RaiseEvent ResizeCompleted(Bounds)
        ElseIf isDragging Then
            isDragging = False
            RaiseEvent DragCompleted(Location)
        End If
    End Sub

    'Actual mouse move: we grab an edge, the opposite edge needs to remain fixed on its side of the display.
    Private Sub ResizeTo(ByVal mouse As Point)
        Dim b = resizeStartBounds
        ' Taken from the starting bounds, e.g. 300 x 188 gives about 1.596.
        Dim aspect As Double = b.Width / CDbl(b.Height)
        Dim pullsWest As Boolean = activeGrip = Grip.Left OrElse activeGrip = Grip.TopLeft OrElse activeGrip = Grip.BottomLeft     'typical drag to the left, right etc.
        Dim pullsNorth As Boolean = activeGrip = Grip.Top OrElse activeGrip = Grip.TopLeft OrElse activeGrip = Grip.TopRight
        ' Only the top and bottom edges go by vertical distance; left, right and all four
        ' corners go by horizontal distance alone.
        Dim vertical As Boolean = activeGrip = Grip.Top OrElse activeGrip = Grip.Bottom
        Dim newWidth As Double
        If vertical Then
            ' E.g. the bottom grip with Top 100 and the pointer at Y 288 gives 188 x 1.596,
            ' about 300 wide.
            newWidth = (If(pullsNorth, b.Bottom - mouse.Y, mouse.Y - b.Top)) * aspect
        Else
            newWidth = If(pullsWest, b.Right - mouse.X, mouse.X - b.Left)
        End If
        ' Min is applied before Max, so MinimumWidth wins if it is ever larger than MaxWidth.
        newWidth = Math.Max(CDbl(MinimumWidth), Math.Min(CDbl(MaxWidth), newWidth))        'clamp to max/min size. Then resize the box
        ' Height always follows width, e.g. width 400 / 1.596 = about 250.7, which CInt rounds
        ' to 251.
        Dim newHeight = newWidth / aspect 'we want a consistent proportion to avoid complexity when scaling the drawing
        ' When pulling west or north the right or bottom edge stays put and the near edge
        ' moves to meet the new size.
        Dim left As Integer = If(pullsWest, b.Right - CInt(newWidth), b.Left)
        Dim top As Integer = If(pullsNorth, b.Bottom - CInt(newHeight), b.Top)
        SetOverlayBounds(New Rectangle(left, top, CInt(newWidth), CInt(newHeight))) 'set the new rect
    End Sub

    ''' <summary>
    ''' Shows the overlay and draws a specific frame. Used by the owner to push
    ''' state while the video is paused.
    ''' </summary>
    Public Sub ShowAt(ByVal telemetry As TelemetryData, ByVal sessionSeconds As Double)
        ' Calls made before the handle exists are dropped, not queued; OnHandleCreated
        ' repaints once it does exist.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            ' Posts to the UI thread without waiting; the guard above runs again there.
            BeginInvoke(New Action(Sub() ShowAt(telemetry, sessionSeconds)))
            Return
        End If
        data = telemetry
        sessionTime = sessionSeconds
        Redraw()
    End Sub

    ''' <summary>
    ''' Marks whether the owner's free-version cap has been reached,
    ''' drawing an end-of-trial marker on the overlay.
    ''' </summary>
    Public Sub SetTrialLimitReached(ByVal reached As Boolean)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() SetTrialLimitReached(reached)))
            Return
        End If
        ' Skips a repaint when nothing changed.
        If trialLimitReached = reached Then Return
        trialLimitReached = reached
        Redraw()
    End Sub

    ''' <summary>
    ''' Resizes and repositions the (windowless) overlay to the given screen
    ''' bounds and repaints at the new size. Used by the owner to lay the
    ''' overlay over the game window's interior.
    ''' </summary>
    Public Sub SetOverlayBounds(ByVal bounds As Rectangle)
        ' VB names ignore case, so without Me the parameter bounds would be assigned to
        ' itself.
        Me.Bounds = bounds
        Redraw()
    End Sub

    ''' <summary>Hold the size steady: this windowless layered form renders at
    ''' device pixels, so letting WinForms rescale it with a DPI change only
    ''' makes the size drift.</summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_DPICHANGED goes to Windows alone, so WinForms neither rescales nor moves the form.
        ' (Mono's forms lack OnDpiChanged, so it can't be cancelled there.)
        If m.Msg = &H2E0 Then
            DefWndProc(m)
            Return
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Renders the overlay at the window's size and puts it on screen with UpdateLayeredWindow.
    ''' Where those Windows calls are missing (Mono), the bitmap is painted in OnPaint instead.
    ''' </summary>
    Private Sub Redraw()
        If IsDisposed OrElse Not IsHandleCreated OrElse Width <= 0 OrElse Height <= 0 Then Return
        Dim bmp As Bitmap = OverlayRenderer.RenderToBitmap(Width, Height, data, sessionTime, styleValue, Nothing, trialLimitReached)
        If Not layeredMissing Then
            Try
                PutLayered(bmp)
                bmp.Dispose()
                Return
            Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
                layeredMissing = True
                ' Without per-pixel alpha the clear parts show the back colour; dark reads like video.
                BackColor = Color.Black
                DoubleBuffered = True
            End Try
        End If
        If painted IsNot Nothing Then painted.Dispose()
        painted = bmp
        Invalidate()
    End Sub

    Private Sub PutLayered(ByVal bmp As Bitmap)
        ' GetDC comes first, so where user32 is missing nothing has been allocated yet.
        Dim screenDc As IntPtr = GetDC(IntPtr.Zero)
        Dim memDc As IntPtr = CreateCompatibleDC(screenDc)
        Dim hBmp As IntPtr = bmp.GetHbitmap(Color.FromArgb(0))
        Dim old As IntPtr = SelectObject(memDc, hBmp)
        Try
            Dim size As New NativeSize With {.Width = bmp.Width, .Height = bmp.Height}
            Dim src As New NativePoint()
            Dim dst As New NativePoint With {.X = Left, .Y = Top}
            Dim blend As New BlendFunction With {.BlendOp = AC_SRC_OVER, .SourceConstantAlpha = 255, .AlphaFormat = AC_SRC_ALPHA}
            UpdateLayeredWindow(Handle, screenDc, dst, size, memDc, src, 0, blend, ULW_ALPHA)
        Finally
            SelectObject(memDc, old)
            DeleteObject(hBmp)
            DeleteDC(memDc)
            ReleaseDC(IntPtr.Zero, screenDc)
        End Try
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If painted IsNot Nothing Then e.Graphics.DrawImage(painted, 0, 0)
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        Redraw()
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)

        ' If drawn after the handle exists, but not showing normally, then it never gets redrawn, try again once the window is shown.
        If Visible Then Redraw()
    End Sub

    ' Show the overlay without activating it, so the game keeps input focus.
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ' Non-activating (does not grab input from the thing in front of which it's
    ' placed) and layered for per-pixel alpha.
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' OR keeps the base styles and adds these two.
            cp.ExStyle = (cp.ExStyle Or WS_EX_NOACTIVATE Or WS_EX_LAYERED)
            Return cp
        End Get
    End Property

End Class
