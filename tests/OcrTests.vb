Imports Xunit

''' <summary>Reading Race Studio's screen: OcrReader on rendered panels and what reads its lines.</summary>
Public Class OcrTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance owns one reader over the tessdata folder beside the test binaries, and
    ''' Dispose releases it.
    ''' </summary>
    Private ReadOnly ocr As New OcrReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tessdata"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ocr.Dispose()
    End Sub

    ' Rows like Race Studio's channel list: the label on the left, the value right-aligned.
    Private Shared Function Panel(ParamArray rows As String()()) As Bitmap
        ' Row i is drawn at y 6 + 24 * i, so four rows make a 104 px panel. Each value is measured
        ' so that it ends at x 292.
        Dim bmp As New Bitmap(300, 8 + rows.Length * 24)
        Using g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 9)
            g.Clear(Color.White)
            For i = 0 To rows.Length - 1
                g.DrawString(rows(i)(0), f, Brushes.Black, 6, 6 + i * 24)
                If rows(i).Length > 1 Then g.DrawString(rows(i)(1), f, Brushes.Black, 292 - g.MeasureString(rows(i)(1), f).Width, 6 + i * 24)
            Next
        End Using
        Return bmp
    End Function

    <Fact>
    Public Sub Locate_FindsSessTRowOnScreen_AndTrackedRereadsIt()
        Using bmp = Panel({"GPS Speed [km/h]", "123.4"}, {"Lap T [s]", "23.456"}, {"Sess T [s]", "1234.567"}, {"RPM [rpm]", "8450"})
            ' The region puts the panel at 500, 300 on screen, so the anchor bounds come back
            ' offset by that amount.
            Dim region As New Rectangle(500, 300, bmp.Width, bmp.Height)
            Assert.True(OcrReader.IsSearchRegion(region))
            Using r = ocr.Read(bmp, region, OcrMode.Locate)
                Assert.True(r.Found, r.RawText)
                ' "1234.567" seconds reads as 1234567 ms.
                Assert.Equal(1234567L, r.TimeMs)
                Assert.InRange(r.Confidence, 0.5, 1.0)
                Assert.Contains("1234.567", r.MatchedLine)
                ' The third row, drawn at y 54 to 70, in screen coordinates.
                Dim a = r.AnchorRegion.Value
                ' Row 3 spans y 54 to 70 in the panel, which is 354 to 370 on screen. The anchor
                ' starts at the region's left edge and stays under 40 px high.
                Assert.True(a.Top <= 354 AndAlso a.Bottom >= 368 AndAlso a.Height < 40 AndAlso a.X = 500, a.ToString())
                ' Subtracting the region's origin turns the anchor back into panel pixels. The
                ' one-row anchor no longer counts as a search region, and Tracked reads that crop
                ' alone.
                Using row = bmp.Clone(New Rectangle(a.X - 500, a.Y - 300, a.Width, a.Height), bmp.PixelFormat)
                    Assert.False(OcrReader.IsSearchRegion(a))
                    Using t = ocr.Read(row, a, OcrMode.Tracked)
                        Assert.Equal(1234567L, t.TimeMs)
                    End Using
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Plain_ReadsTheTimeAlone()
        Using bmp = Panel({"83.450"}), r = ocr.Read(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), OcrMode.Plain)
            Assert.True(r.Found, r.RawText)
            Assert.Equal(83450L, r.TimeMs)
            Assert.NotNull(r.ProcessedImage)
            ' Plain mode keeps the processed image but gives no anchor.
            Assert.Null(r.AnchorRegion)
        End Using
    End Sub

    <Fact>
    Public Sub Plain_ReadsTheEightsOfARaceStudioRowOnScreen()
        ' The row as the Race Studio stand-in draws it, captured from the screen: enlarged 3x,
        ' libgdiplus blurred these 8s into 6s. The bottom right corner keeps clear of other tests' windows.
        Dim value = ""
        ' The form is borderless and placed so that its bottom right corner meets the primary
        ' screen's corner.
        Using row As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .BackColor = Color.White,
                                   .Font = New Font("Segoe UI", 9), .ClientSize = New Size(280, 22), .Location = Screen.PrimaryScreen.Bounds.Location + Screen.PrimaryScreen.Bounds.Size - New Size(280, 22)}
            AddHandler row.Paint, Sub(s, e)
                                      TextRenderer.DrawText(e.Graphics, "Sess T [s]", row.Font, New Rectangle(8, 0, 170, 22), Color.Black, TextFormatFlags.VerticalCenter)
                                      TextRenderer.DrawText(e.Graphics, value, row.Font, New Rectangle(150, 0, 122, 22), Color.Black, TextFormatFlags.VerticalCenter Or TextFormatFlags.Right)
                                  End Sub
            row.Show()
            ' The loop reuses the variable that the Paint handler reads, so each Refresh repaints
            ' with the current value before the capture.
            For Each value In {"84.450", "808.800", "880.080"}
                row.Refresh()
                Dim region = row.RectangleToScreen(row.ClientRectangle)
                Using bmp = ScreenCapture.CaptureRegion(region), r = ocr.Read(bmp, region, OcrMode.Plain)
                    ' Removing the point gives milliseconds: 808.800 becomes 808800.
                    Assert.Equal(CLng(value.Replace(".", "")), r.TimeMs)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Locate_PanelWithoutSessT_FindsNothing()
        Using bmp = Panel({"Lap T [s]", "23.456"}, {"RPM [rpm]", "8450"}, {"Gear [#]", "3"}, {"GPS Speed [km/h]", "88.3"})
            Dim region As New Rectangle(0, 0, bmp.Width, bmp.Height)
            Using r = ocr.Read(bmp, region, OcrMode.Locate)
                ' Without the labelled row nothing is found, but RawText still holds what was
                ' read.
                Assert.False(r.Found)
                Assert.Null(r.TimeMs)
                Assert.Null(r.AnchorRegion)
                Assert.Contains("Lap T", r.RawText)
            End Using
            ' A Plain region is taken to show the time alone, so its first time is read.
            Using r = ocr.Read(bmp, region, OcrMode.Plain)
                ' 23.456 on the first row becomes 23456 ms.
                Assert.Equal(23456L, r.TimeMs)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReadLines_GivesRowsWithBoundsInTheInputPixels()
        Using bmp = Panel({"Sess T [s]", "83.450"}, {"GPS Latitude [deg]", "51.123456"}, {"GPS Longitude [deg]", "1.234567"})
            ' Lines keep their bounds in the bitmap's own pixels, so row 3, drawn from y 54, is
            ' checked against a band around that row.
            Dim lines = ocr.ReadLines(bmp, OcrMode.Speed)
            Assert.Contains("51.123456", LineCrossings.ValueOnRow(lines, "Latitude"))
            Dim lon = lines.Single(Function(l) l.Text.Contains("Longitude"))
            ' The third row is drawn from y 54.
            Assert.InRange(lon.Bounds.Top, 52, 62)
            Assert.InRange(lon.Bounds.Bottom, 60, 74)
            Assert.True(lon.Bounds.Right <= bmp.Width)
        End Using
    End Sub

    <Fact>
    Public Sub LoadedSessions_ReadFromPanel_MarksTheActiveOne()
        Using bmp As New Bitmap(400, 190)
            Using g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 9)
                g.Clear(Color.White)
                Dim label = "Sessions Loaded"
                g.DrawString(label, f, Brushes.Black, (400 - g.MeasureString(label, f).Width) / 2, 6)
                ' Session title lines alternate with lap-time lines. "Shown Channels" ends the
                ' list, so the session after it is not returned.
                Dim rows = {"Miata - 2026, Apr 25 1:54 PM", "1:23.456", "Kart - 2026, Apr 26 9:05 AM", "0:58.120", "Shown Channels", "Old - 2025, Jan 3 2:00 PM"}
                For i = 0 To rows.Length - 1
                    g.DrawString(rows(i), f, Brushes.Black, 10, 32 + i * 24)
                Next
                ' The active session's orange icon, at the right end of its lap line.
                g.FillEllipse(New SolidBrush(Color.FromArgb(255, 140, 0)), 368, 32 + 3 * 24, 12, 12)
            End Using
            ' The orange dot lies at y 104, at the right end of the fourth line, which is the
            ' second session's lap time. That makes the second session the active one. Its start
            ' reads 9:05 AM as 09:05, and the first one's 1:54 PM as 13:54.
            Dim sessions = LoadedSessionsReader.Read(bmp, ocr)
            Assert.Equal({"Miata", "Kart"}, sessions.Select(Function(s) s.Name))
            Assert.Equal({#2026-04-25 13:54:00#, #2026-04-26 09:05:00#}, sessions.Select(Function(s) s.Start))
            Assert.Equal({False, True}, sessions.Select(Function(s) s.IsActive))
        End Using
    End Sub

    <Fact>
    Public Sub SessionTimeFilter_ConfirmsFirstAndDoubtfulReadings()
        Dim filter As New SessionTimeFilter()
        ' The first reading always waits for one within 2 s of it.
        Assert.Equal(ReadingDecision.NeedsConfirmation, filter.Evaluate(61000, 0.9F))
        ' 62500 comes 1.5 s after the first reading, within 2 s, so it is accepted. After that,
        ' even a jump of 7.5 s is accepted.
        Assert.Equal(ReadingDecision.Accept, filter.Evaluate(62500, 0.9F))
        Assert.Equal(ReadingDecision.Accept, filter.Evaluate(70000, 0.9F))
        ' Low confidence, or a change in the number of digits, waits too.
        Assert.Equal(ReadingDecision.NeedsConfirmation, filter.Evaluate(70200, 0.3F))
        ' 700200 has six digits where 70000 had five, so it waits. 700400, 200 ms later, confirms
        ' it.
        Assert.Equal(ReadingDecision.NeedsConfirmation, filter.Evaluate(700200, 0.9F))
        Assert.Equal(ReadingDecision.Accept, filter.Evaluate(700400, 0.9F))
        filter.Reset()
        ' After Reset, the next reading waits again, as a first reading does.
        Assert.Equal(ReadingDecision.NeedsConfirmation, filter.Evaluate(700600, 0.9F))
    End Sub
End Class
