' Stand-in for LibVLCSharp.WinForms' VideoView, which no registry here serves: a plain control
' whose window libVLC draws into (Hwnd on Windows, XWindow under X11).
Imports LibVLCSharp.Shared

Namespace Global.LibVLCSharp.WinForms
    ''' <summary>
    ''' Gives the assigned media player this control's native window once both the player and the
    ''' handle exist, and takes the window back when the player changes or the handle is destroyed.
    ''' </summary>
    Public Class VideoView
        Inherits Control

        Private _mediaPlayer As MediaPlayer

        Public Sub New()
            BackColor = Color.Black
        End Sub

        Public Property MediaPlayer As MediaPlayer
            Get
                Return _mediaPlayer
            End Get
            Set(value As MediaPlayer)
                If _mediaPlayer Is value Then Return
                Detach()
                _mediaPlayer = value
                Attach()
            End Set
        End Property

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            Attach()
        End Sub

        Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
            Detach()
            MyBase.OnHandleDestroyed(e)
        End Sub

        Private Sub Attach()
            If _mediaPlayer Is Nothing OrElse Not IsHandleCreated Then Return
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                _mediaPlayer.Hwnd = Handle
            Else
                _mediaPlayer.XWindow = CUInt(Handle.ToInt64())
            End If
        End Sub

        Private Sub Detach()
            If _mediaPlayer Is Nothing Then Return
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                _mediaPlayer.Hwnd = IntPtr.Zero
            Else
                _mediaPlayer.XWindow = 0
            End If
        End Sub
    End Class
End Namespace
