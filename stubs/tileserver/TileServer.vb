' Stand-in for Esri's World Imagery tile service and TalvaLin's map key manifest, on 127.0.0.1.
' It hands out a key of its own (GET /mapkeys.json, made afresh each start) and answers
' .../tile/{z}/{y}/{x}?token=<that key> with a plain 256x256 PNG drawn for the tile: a colour from
' its column and row, its edges, and its z/y/x and north-west corner. A wrong key gets ArcGIS's
' 498 answer, a tile outside the world 404. Argument: [port], 8765 if none.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

Public Module TileServer

    Private ReadOnly Key As String = "standin-" & Guid.NewGuid().ToString("N")

    Public Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 8765)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Tile stand-in on http://127.0.0.1:{port}/")
        Do
            Dim context = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            Finally
                context.Response.Close()
            End Try
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request, response = context.Response
        Dim parts = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Console.WriteLine(request.Url.PathAndQuery)
        If request.Url.AbsolutePath = "/mapkeys.json" Then
            Send(response, 200, "application/json", Encoding.UTF8.GetBytes($"{{""esri"":""{Key}""}}"))
            Return
        End If
        Dim z, y, x As Integer
        If parts.Length < 4 OrElse parts(parts.Length - 4) <> "tile" OrElse Not Integer.TryParse(parts(parts.Length - 3), z) OrElse
           Not Integer.TryParse(parts(parts.Length - 2), y) OrElse Not Integer.TryParse(parts(parts.Length - 1), x) Then
            Send(response, 404, "text/plain", Encoding.UTF8.GetBytes("Not found"))
        ElseIf request.QueryString("token") <> Key Then
            Send(response, 498, "application/json", Encoding.UTF8.GetBytes("{""error"":{""code"":498,""message"":""Invalid token.""}}"))
        ElseIf z < 0 OrElse z > 23 OrElse x < 0 OrElse y < 0 OrElse x >= (1 << z) OrElse y >= (1 << z) Then
            Send(response, 404, "text/plain", Encoding.UTF8.GetBytes("No such tile"))
        Else
            Send(response, 200, "image/png", DrawTile(z, y, x))
        End If
    End Sub

    Private Sub Send(response As HttpListenerResponse, status As Integer, type As String, body As Byte())
        response.StatusCode = status
        response.ContentType = type
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
    End Sub

    ' Neighbouring tiles get different greens and browns, so the seams show where the map joins them.
    Private Function DrawTile(z As Integer, y As Integer, x As Integer) As Byte()
        Dim n = 1 << z
        Dim lon = x / n * 360 - 180
        Dim lat = Math.Atan(Math.Sinh(Math.PI * (1 - 2 * y / n))) * 180 / Math.PI
        Dim shade = (x * 7 + y * 13) Mod 5
        Using bmp As New Bitmap(256, 256), g = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(40 + shade * 12, 70 + shade * 8, 40 + (x Mod 3) * 15))
            Using pen As New Pen(Color.FromArgb(120, 150, 110)), font As New Font(FontFamily.GenericSansSerif, 10)
                g.DrawRectangle(pen, 0, 0, 255, 255)
                g.DrawString(String.Format(CultureInfo.InvariantCulture, "{0}/{1}/{2}{3}{4:F5}, {5:F5}", z, y, x, vbLf, lat, lon), font, Brushes.White, 4, 4)
            End Using
            Using ms As New MemoryStream()
                bmp.Save(ms, ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function

End Module
