Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Public Class SplashForm

    Private WithEvents tmrFade As New Timer() With {
        .Interval = 50
    }

    Private ReadOnly pic As New PictureBox() With {
        .Dock = DockStyle.Fill,
        .SizeMode = PictureBoxSizeMode.Zoom
    }

    Private statusText As String = "Starting..."

    ' Update the loading message on the splash screen, from any thread. Does
    ' nothing when there is no splash screen whose window is ready, so the
    ' main form can call this at any time.
    Public Shared Sub SetStatus(text As String)
        Try
            Dim splash = TryCast(My.Application.SplashScreen, SplashForm)
            ' BeginInvoke throws without a window handle, so a splash screen that is not ready yet
            ' is skipped.
            If splash Is Nothing OrElse splash.IsDisposed OrElse Not splash.IsHandleCreated Then Return

            ' Runs on the UI thread and does not wait, so statusText is only ever written there.
            splash.BeginInvoke(Sub()
                                   splash.statusText = text
                                   splash.pic.Invalidate()
                               End Sub)
        Catch
            ' never let a status line break the application
        End Try
    End Sub

    ' PictureBox has no text of its own, so the status line is drawn across
    ' the foot of the image - a dark strip behind the words so the wording
    ' reads over bright artwork as well as dark.
    Private Sub PaintStatus(sender As Object, e As PaintEventArgs)
        Const stripHeight = 34
        ' The strip is the bottom 34 pixels of the picture; at a height of 500 it starts at y =
        ' 466.
        Dim strip As New Rectangle(0, pic.Height - stripHeight, pic.Width, stripHeight)
        Using backing As New SolidBrush(Color.FromArgb(150, 0, 0, 0)),
              words As New SolidBrush(Color.FromArgb(225, 232, 240)),
              font As New Font("Segoe UI", 10.0F),
              format As New StringFormat With {
                  .Alignment = StringAlignment.Center,
                  .LineAlignment = StringAlignment.Center
              }
            e.Graphics.FillRectangle(backing, strip)
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
            e.Graphics.DrawString(statusText, font, words, strip, format)
        End Using
    End Sub

    Public Sub New()
        InitializeComponent()
        AddHandler pic.Paint, AddressOf PaintStatus
        ' Replaces the designer's Font scaling, so the 900 × 500 size is not rescaled.
        AutoScaleMode = AutoScaleMode.None

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(900, 500)
        BackColor = Color.Black
        TopMost = True
        ShowInTaskbar = False
        ' Starts clear for the fade-in.
        Opacity = 0

        Controls.Add(pic)

        Try
            ' A missing or unreadable icon leaves the default icon in place.
            Icon = New Icon(Path.Combine(Application.StartupPath, "Images\talvalin-icon.ico"))
        Catch
        End Try

        Dim imagePath = Path.Combine(Application.StartupPath, "Images\rs3videosync-splash.png")
        ' Without the image the form stays black, with only the status strip drawn.
        If File.Exists(imagePath) Then
            pic.Image = Image.FromFile(imagePath)
        End If

        ClientSize = pic.Size
    End Sub

    Private Sub SplashForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        tmrFade.Start()
    End Sub

    ''' <summary>
    ''' Opacity rises 0.08 every 50 ms tick. Starting from 0, it reaches 1 after 13 ticks, about 650
    ''' ms.
    ''' </summary>
    Private Sub tmrFade_Tick(sender As Object, e As EventArgs) Handles tmrFade.Tick
        If Opacity < 1 Then
            Opacity += 0.08
        Else
            Opacity = 1
            tmrFade.Stop()
        End If
    End Sub


End Class
