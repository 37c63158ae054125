Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports Tesseract

''' <summary>One line of text read from an image, with its bounds in the image's pixels.</summary>
Public Class OcrLine
    Public Property Text As String
    Public Property Bounds As Rectangle
End Class

''' <summary>What one OCR read of Race Studio's screen found.</summary>
Public Class OcrReading
    Implements IDisposable

    Public Property Found As Boolean
    Public Property TimeMs As Long?
    Public Property Confidence As Double
    Public Property AnchorRegion As Rectangle?
    Public Property ProcessedImage As Bitmap
    Public Property RawText As String = ""
    Public Property MatchedLine As String = ""
    Public Property ElapsedMs As Long?

    Public Sub Dispose() Implements IDisposable.Dispose
        ProcessedImage?.Dispose()
        ProcessedImage = Nothing
    End Sub
End Class

''' <summary>Reads Race Studio's session time and rows from screen captures with Tesseract.</summary>
Public Class OcrReader
    Implements IDisposable

    Private ReadOnly engine As TesseractEngine
    ' One engine serves the UI thread and the capture timer's pool thread, one image at a time.
    Private ReadOnly engineLock As New Object()

    Shared Sub New()
        ' Debian's Tesseract spreads each small read over OpenMP threads that spin, several times
        ' slower than one thread; the limit must be set before the library loads.
        If Environment.GetEnvironmentVariable("OMP_THREAD_LIMIT") Is Nothing Then Environment.SetEnvironmentVariable("OMP_THREAD_LIMIT", "1")
    End Sub

    Public Sub New(tessdataPath As String)
        engine = New TesseractEngine(tessdataPath, "eng", EngineMode.Default)
    End Sub

    ' Race Studio's session time row, matched with spaces taken out: "Sess T [s]  83.450".
    Private Const SessTLabel As String = "SessT"
    ' The time as Race Studio shows it, seconds with three decimals. The point may read as a comma
    ' or be read twice ("2.469.085"), so every digit is kept: the digits are the milliseconds.
    Private Shared ReadOnly TimePattern As New Regex("\d[\d.,]*[.,]\d{3}(?!\d)")

    ''' <summary>
    ''' Reads the session time from a capture of the screen region. Plain: the region shows only
    ''' the time. Locate: finds the "Sess T" row in a panel and gives its AnchorRegion on the
    ''' screen. Tracked: re-reads that row, which must still carry its label.
    ''' </summary>
    Public Function Read(bmp As Bitmap, region As Rectangle, mode As OcrMode) As OcrReading
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Dim result As New OcrReading()
        Dim rawText As String = Nothing, confidence As Single
        Dim lines = Recognise(bmp, mode, result.ProcessedImage, rawText, confidence)
        result.RawText = rawText
        result.Confidence = confidence

        Dim row = lines.FirstOrDefault(Function(l) l.Text.Replace(" ", "").IndexOf(SessTLabel, StringComparison.OrdinalIgnoreCase) >= 0)
        ' Only a region drawn round the time alone (Plain) is read without the label.
        If row Is Nothing AndAlso mode = OcrMode.Plain Then row = lines.FirstOrDefault(Function(l) TimePattern.IsMatch(l.Text))
        ' The value follows the unit's "]"; with no "]" read, IndexOf gives -1 and the whole line is used.
        Dim m = If(row Is Nothing, Match.Empty, TimePattern.Match(row.Text.Substring(row.Text.IndexOf("]"c) + 1)))
        Dim ms As Long
        If m.Success AndAlso Long.TryParse(Regex.Replace(m.Value, "\D", ""), ms) Then
            result.TimeMs = ms
            result.Found = True
            result.MatchedLine = row.Text
            If mode = OcrMode.Locate Then
                ' The row across the whole region, so a longer value still fits, with a third of
                ' its height above and below.
                Dim pad = row.Bounds.Height \ 3 + 2
                Dim top = Math.Max(0, row.Bounds.Top - pad)
                result.AnchorRegion = New Rectangle(region.X, region.Y + top, region.Width,
                                                    Math.Min(bmp.Height, row.Bounds.Bottom + pad) - top)
            End If
        End If
        result.ElapsedMs = watch.ElapsedMilliseconds
        Return result
    End Function

    ''' <summary>The lines of text in the image, in the order Tesseract reads them, with bounds in its pixels.</summary>
    Public Function ReadLines(bmp As Bitmap, Optional mode As OcrMode = OcrMode.Plain) As List(Of OcrLine)
        Dim processed As Bitmap = Nothing
        Try
            Return Recognise(bmp, mode, processed, Nothing, Nothing)
        Finally
            processed?.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' True for a region tall enough to hold several rows of the channel list, which is searched
    ''' for the "Sess T" row, rather than a region drawn round the time alone.
    ''' </summary>
    Public Shared Function IsSearchRegion(r As Rectangle) As Boolean
        Return r.Height > 80
    End Function

    ' Enlarges the image twice for Tesseract, which reads screen-sized text poorly, and reads its
    ' lines (under libgdiplus three times blurs an 8 on screen into a 6).
    Private Function Recognise(bmp As Bitmap, mode As OcrMode, ByRef processed As Bitmap,
                               ByRef rawText As String, ByRef confidence As Single) As List(Of OcrLine)
        Dim scale = 2
        processed = New Bitmap(bmp.Width * scale, bmp.Height * scale)
        processed.SetResolution(96 * scale, 96 * scale)
        Using g = Graphics.FromImage(processed)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.DrawImage(bmp, 0, 0, processed.Width, processed.Height)
        End Using
        ' Tesseract's own layout analysis drops the channel list's right-aligned value column, so
        ' the list is read as one block of rows.
        Dim segMode = If(mode = OcrMode.Tracked, PageSegMode.SingleLine, PageSegMode.SingleBlock)
        Dim lines As New List(Of OcrLine)
        SyncLock engineLock
            Using pix = PixConverter.ToPix(processed), page = engine.Process(pix, segMode)
                rawText = page.GetText()
                confidence = page.GetMeanConfidence()
                Using iter = page.GetIterator()
                    iter.Begin()
                    Do
                        Dim text = iter.GetText(PageIteratorLevel.TextLine)
                        Dim box As Rect
                        If Not String.IsNullOrWhiteSpace(text) AndAlso iter.TryGetBoundingBox(PageIteratorLevel.TextLine, box) Then
                            lines.Add(New OcrLine With {.Text = text.Trim(),
                                .Bounds = New Rectangle(box.X1 \ scale, box.Y1 \ scale, (box.Width + scale - 1) \ scale, (box.Height + scale - 1) \ scale)})
                        End If
                    Loop While iter.Next(PageIteratorLevel.TextLine)
                End Using
            End Using
        End SyncLock
        Return lines
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock engineLock
            engine.Dispose()
        End SyncLock
    End Sub

End Class
