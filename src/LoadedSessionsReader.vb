Imports System.Text.RegularExpressions

Public Class LoadedSession
    Public Property Name As String = ""
    Public Property Start As DateTime
    Public Property IsActive As Boolean
End Class

Public Module LoadedSessionsReader
    ' Header rows look like: "<name> - 2026, Apr 25 1:54 PM"
    ' The separator between name and timestamp is a dash rendered as " - ".
    ' Tesseract sometimes reads it as en-dash "–" or em-dash "—".
    Private ReadOnly HeaderPattern As New Regex(
        "(?<name>.*?)\s*[-–—]\s*(?<year>20\d\d),\s*(?<mon>[A-Za-z]{3})\s+(?<day>\d{1,2})\s+(?<hour>\d{1,2}):(?<min>\d{2})\s*(?<ap>[AaPp])",
        RegexOptions.Compiled)

    ' Lap times look like: "0:00.000"
    Private ReadOnly LapPattern As New Regex(
        "\d{1,2}:\d{2}\.\d{3}",
        RegexOptions.Compiled)

    Public Function Read(capture As Bitmap, ocr As OcrReader) As List(Of LoadedSession)
        Dim lines = ocr.ReadLines(capture)
        ' Parse assigns each lap line to the nearest header above it, so lines must be in
        ' top-to-bottom order.
        Return Parse(lines.OrderBy(Function(l) l.Bounds.Top).ToList(), capture)
    End Function

    Public Function Parse(lines As List(Of OcrLine), capture As Bitmap) As List(Of LoadedSession)
        Dim result As New List(Of LoadedSession)
        Dim shownChannelsLine = lines.FirstOrDefault(
            Function(l) l.Text.IndexOf("Shown Channels", StringComparison.OrdinalIgnoreCase) >= 0)
        ' Lines at or below the "Shown Channels" marker are ignored. Without the marker, every
        ' line is considered.
        Dim shownChannelsTop As Integer = If(shownChannelsLine Is Nothing, Integer.MaxValue, shownChannelsLine.Bounds.Top)

        ' Anchor the active-icon X-range to the "Sessions Loaded" label in the top bar,
        ' then fall back to the widest lap line only if OCR misses the label.
        Dim sessionsLabel = lines.FirstOrDefault(
            Function(l) l.Text.IndexOf("Sessions Loaded", StringComparison.OrdinalIgnoreCase) >= 0)
        Dim lapLines = lines.Where(Function(l) l.Bounds.Top < shownChannelsTop AndAlso LapPattern.IsMatch(l.Text)).ToList()
        Dim lapXRef As Integer
        If sessionsLabel IsNot Nothing Then
            ' Example: a label spanning x 300 to 420 gives lapXRef 720, which HasActiveIcon uses
            ' as the panel's right edge.
            lapXRef = sessionsLabel.Bounds.Left + sessionsLabel.Bounds.Right
        ElseIf lapLines.Count > 0 Then
            lapXRef = lapLines.Max(Function(l) l.Bounds.Right)
        Else
            ' With neither the label nor any lap line there is no X reference, so an empty list is
            ' returned even if headers were read.
            Return result
        End If

        Dim current As LoadedSession = Nothing
        For Each line In lines
            If line.Bounds.Top >= shownChannelsTop Then Continue For

            ' A line that matches both patterns is treated as a header.
            Dim hdr = TryParseHeader(line.Text)
            If hdr IsNot Nothing Then
                current = hdr
                result.Add(current)
                Continue For
            End If

            ' Lap lines before the first header are ignored. Several sessions can end up marked
            ' active.
            If current IsNot Nothing AndAlso
               LapPattern.IsMatch(line.Text) AndAlso
               HasActiveIcon(capture, line.Bounds, lapXRef) Then
                current.IsActive = True
            End If
        Next

        Return result
    End Function

    Private Function TryParseHeader(text As String) As LoadedSession
        Dim m = HeaderPattern.Match(text)
        If Not m.Success Then Return Nothing
        Try
            ' Only invariant three-letter month names parse. An OCR misread throws, and the header
            ' is rejected by the Catch, as is an impossible date such as Apr 31.
            Dim monthNum = DateTime.ParseExact(m.Groups("mon").Value, "MMM",
                                               System.Globalization.CultureInfo.InvariantCulture).Month
            ' 12 AM becomes 0, 12 PM becomes 12, and 1 PM becomes 13.
            Dim hour = Integer.Parse(m.Groups("hour").Value) Mod 12
            If Char.ToUpperInvariant(m.Groups("ap").Value(0)) = "P"c Then hour += 12

            ' Seconds are always 0, and the Kind is Unspecified.
            Return New LoadedSession With {
                .Name = m.Groups("name").Value.Trim(),
                .Start = New DateTime(Integer.Parse(m.Groups("year").Value), monthNum,
                                      Integer.Parse(m.Groups("day").Value), hour,
                                      Integer.Parse(m.Groups("min").Value), 0)
            }
        Catch
            Return Nothing
        End Try
    End Function

    ' The active session shows an orange "o" icon at the right end of its lap line.
    ' Sample the strip between roughly 88% of the panel's right edge and the panel edge,
    ' above and below the lap line's vertical span, and look for a high count of strong
    ' orange-pixel candidates. The text body of the lap line is excluded by the X range,
    ' so lap-time digit anti-aliasing can't accumulate enough candidates to false-trigger.
    Private Function HasActiveIcon(bmp As Bitmap, lineBounds As Rectangle, panelRight As Integer) As Boolean
        ' Example: panelRight 1000 samples x 880 to 1000, clipped to the bitmap width.
        Dim xStart As Integer = Math.Max(0, CInt(panelRight * 0.88))
        Dim xEnd As Integer = Math.Min(bmp.Width - 1, panelRight)
        ' The 4 px padding catches an icon that extends past the OCR line box.
        Dim yStart As Integer = Math.Max(0, lineBounds.Top - 4)
        Dim yEnd As Integer = Math.Min(bmp.Height - 1, lineBounds.Bottom + 4)
        Dim candidates As Integer = 0
        For y = yStart To yEnd
            For x = xStart To xEnd
                Dim c = bmp.GetPixel(x, y)
                ' This matches strong orange: high red, mid green and low blue, with red at least
                ' 90 above blue.
                If c.R > 190 AndAlso c.G > 80 AndAlso c.G < 175 AndAlso c.B < 120 AndAlso
                    (c.R - c.B) > 90 Then
                    candidates += 1
                End If
            Next
        Next
        ' At least 6 matching pixels are needed, so a few stray orange pixels do not mark the
        ' session active.
        Return candidates >= 6
    End Function
End Module
