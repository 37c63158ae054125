Imports System.Drawing.Imaging
Imports Xunit

Public Class OverlayTests

    ' A small Race Studio CSV export: 20 s at 20 Hz.
    Private Shared Function LoadCsv() As TelemetryData
        Dim path = IO.Path.GetTempFileName()
        ' The file has a sample rate and duration preamble, a blank line, channel names and a
        ' units row. Then come 400 rows, 1/20 s apart. The invariant culture keeps decimal points
        ' in the numbers.
        Dim lines As New List(Of String) From {"""Sample Rate"",""20""", """Duration"",""20""", "",
            """Time"",""GPS Speed"",""RPM"",""GPS LatAcc"",""GPS LonAcc""", """s"",""km/h"",""rpm"",""g"",""g"""}
        For i As Integer = 0 To 399
            Dim t = i / 20.0
            lines.Add(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}"",""{1}"",""{2}"",""{3}"",""{4}""",
                                    t, 80 + 40 * Math.Sin(t), 8000 + 3000 * Math.Sin(t), Math.Sin(t / 2), 0.5 * Math.Cos(t)))
        Next
        IO.File.WriteAllLines(path, lines)
        Try
            Return TelemetryData.LoadFromCsv(path)
        Finally
            ' The file is deleted even if loading throws. On success, the data has already been
            ' read by the time the file goes.
            IO.File.Delete(path)
        End Try
    End Function

    <Fact>
    Public Sub BoundsAndSizePercentRoundTrip()
        For Each layout As OverlayLayout In [Enum].GetValues(GetType(OverlayLayout))
            For Each anchor As OverlayAnchor In [Enum].GetValues(GetType(OverlayAnchor))
                Dim style As New OverlaySettings With {.Layout = layout, .Anchor = anchor}
                Dim lo As Integer, hi As Integer
                OverlaySettings.SizeLimits(layout, lo, hi)
                ' The size is set midway between the layout's limits. VB's / gives a Double, so an
                ' odd sum keeps its half.
                style.SetLayoutSize(layout, (lo + hi) / 2)
                ' For the Custom anchor, 0.25 and 0.5 put the box at a quarter of 1280 and half of
                ' 720, which is 320, 360.
                Dim r = OverlayRenderer.ResolveBounds(1280, 720, style, 0.25, 0.5, Nothing)
                ' SizePercentFor must give back the size that ResolveBounds was given, to within
                ' 0.2.
                Assert.InRange(OverlayRenderer.SizePercentFor(r, 1280, 720, style), (lo + hi) / 2 - 0.2, (lo + hi) / 2 + 0.2)
                If anchor = OverlayAnchor.Custom Then
                    Assert.Equal(New Point(320, 360), r.Location)
                Else
                    Assert.True(New Rectangle(0, 0, 1280, 720).Contains(r), $"{layout} {anchor} {r}")
                End If
            Next
        Next
    End Sub

    <Fact>
    Public Sub RendersEachLayoutFromCsv()
        Dim data = LoadCsv()
        For Each layout As OverlayLayout In [Enum].GetValues(GetType(OverlayLayout))
            Dim style As New OverlaySettings With {.Layout = layout}
            Dim r = OverlayRenderer.ResolveBounds(1280, 720, style, Nothing, Nothing, data)
            Using bmp = OverlayRenderer.RenderToBitmap(r.Width, r.Height, data, 3.5, style, Nothing, False),
                  blank = OverlayRenderer.RenderToBitmap(r.Width, r.Height, data, 12.0, style, Nothing, False)
                Assert.Equal(PixelFormat.Format32bppArgb, bmp.PixelFormat)
                ' Transparent outside the rounded panel, drawn inside it, and the readings move with time.
                Assert.Equal(0, bmp.GetPixel(0, 0).A)
                Assert.True(bmp.GetPixel(r.Width \ 2, r.Height \ 2).A > 0, layout.ToString())
                Assert.False(SamePixels(bmp, blank), layout.ToString())
            End Using
        Next
    End Sub

    Private Shared Function SamePixels(a As Bitmap, b As Bitmap) As Boolean
        ' It compares every second pixel in each direction, a quarter of all pixels, and expects
        ' both bitmaps to be the same size.
        For x As Integer = 0 To a.Width - 1 Step 2
            For y As Integer = 0 To a.Height - 1 Step 2
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    <Fact>
    Public Sub TrialMarkerFitsTheNarrowestOverlay()
        ' 170 px is the overlay window's least width. The panel is centred clear of the right edge,
        ' so only a marker running past the edge reaches it.
        Using bmp = OverlayRenderer.RenderToBitmap(170, 120, Nothing, 0, New OverlaySettings(), Nothing, True)
            Assert.True(bmp.GetPixel(12, 104).A > 0)
            Assert.Equal(0, bmp.GetPixel(166, 104).A)
        End Using
    End Sub

    <Fact>
    Public Sub FormatsLapTimes()
        Assert.Equal("1:05.43", OverlayRenderer.FormatLapTime(65.432))
        ' 59.999 rounds to 60.00 s and carries into the minute, giving 1:00.00 rather than
        ' 0:60.00.
        Assert.Equal("1:00.00", OverlayRenderer.FormatLapTime(59.999))
        Assert.Equal("0:09.50", OverlayRenderer.FormatLapTime(9.5))
    End Sub
End Class
