Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Finds Race Studio 3 (or 2)'s main window and captures parts of it from the screen. Under Mono
''' the window calls come from the stand-in in stubs/user32; where they are missing, FindNow reports
''' no window instead of an error, and the other calls, which need a window it found, are not reached.
''' </summary>
Public Class RaceStudioWindow

    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeRect
        Public Left, Top, Right, Bottom As Integer
    End Structure

    <DllImport("user32.dll")>
    Private Shared Function EnumWindows(callback As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetWindowTextW(hWnd As IntPtr, text As StringBuilder, maxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsIconic(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef rect As NativeRect) As Boolean
    End Function

    Private Shared ReadOnly TitleMarks As String() = {"Race Studio 3", "RaceStudio3", "Race Studio 2", "RaceStudio2"}

    Private handle As IntPtr = IntPtr.Zero

    ''' <summary>Looks for Race Studio's window again; True when one is found.</summary>
    Public Function FindNow() As Boolean
        Dim found As IntPtr = IntPtr.Zero
        Try
            EnumWindows(Function(hWnd, lParam)
                            If Not IsWindowVisible(hWnd) Then Return True
                            Dim title = ReadTitle(hWnd)
                            If TitleMarks.Any(Function(m) title.IndexOf(m, StringComparison.OrdinalIgnoreCase) >= 0) Then
                                found = hWnd
                                Return False
                            End If
                            Return True
                        End Function, IntPtr.Zero)
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            found = IntPtr.Zero
        End Try
        handle = found
        Return handle <> IntPtr.Zero
    End Function

    Public Function IsRunning() As Boolean
        Return FindNow()
    End Function

    Public Function GetTitle() As String
        If handle = IntPtr.Zero AndAlso Not FindNow() Then Return ""
        Return ReadTitle(handle)
    End Function

    ''' <summary>The window's bounds on the screen, or Rectangle.Empty when it is not found.</summary>
    Public Function GetBounds() As Rectangle
        If handle = IntPtr.Zero AndAlso Not FindNow() Then Return Rectangle.Empty
        Dim r As NativeRect
        If Not GetWindowRect(handle, r) Then Return Rectangle.Empty
        Return Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom)
    End Function

    Public Function IsMinimized() As Boolean
        Return handle <> IntPtr.Zero AndAlso IsIconic(handle)
    End Function

    ''' <summary>
    ''' The channel list down Race Studio's left side, in screen coordinates: a quarter of the
    ''' window's width, below its title bar and toolbars.
    ''' </summary>
    Public Function ChannelPanelRegion() As Rectangle
        Dim b = GetBounds()
        If b.IsEmpty OrElse IsMinimized() Then Return Rectangle.Empty
        Dim top = Math.Min(120, b.Height \ 4)
        Return New Rectangle(b.X, b.Y + top, Math.Max(1, b.Width \ 4), Math.Max(1, b.Height - top))
    End Function

    ''' <summary>
    ''' Captures a screen region. False when Race Studio is minimised or hidden; when its window
    ''' is not found, the given region is still captured, as a saved region is read without it.
    ''' </summary>
    Public Function TryCapture(region As Rectangle, ByRef bmp As Bitmap) As Boolean
        bmp = Nothing
        If region.Width <= 0 OrElse region.Height <= 0 Then Return False
        If FindNow() AndAlso (IsMinimized() OrElse Not IsWindowVisible(handle)) Then Return False
        Try
            bmp = ScreenCapture.CaptureRegion(region)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Captures the sessions panel, the top of the channel list.</summary>
    Public Function TryCaptureSessionsPanel(ByRef bmp As Bitmap) As Boolean
        bmp = Nothing
        If Not FindNow() Then Return False
        Return TryCapture(ChannelPanelRegion(), bmp)
    End Function

    Private Shared Function ReadTitle(hWnd As IntPtr) As String
        Dim sb As New StringBuilder(512)
        GetWindowTextW(hWnd, sb, sb.Capacity)
        Return sb.ToString()
    End Function

End Class
