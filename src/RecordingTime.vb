Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>Guesses when a video's recording started, from every source that may know it.</summary>
Public NotInheritable Class RecordingTime

    ''' <summary>One candidate start of the recording, in local time.</summary>
    Public Class Reading
        Public Property Time As DateTime
    End Class

    ' Camera and phone names such as VID_20240518_143012, DJI_20240518143012_0001 or
    ' 2024-05-18 14-30-12 hold the start by the camera's own clock.
    Private Shared ReadOnly NameStamp As New Regex("(?<!\d)(20\d\d)[-_.]?(\d\d)[-_.]?(\d\d)[-_ T.]?(\d\d)[-_.]?(\d\d)[-_.]?(\d\d)")

    ''' <summary>
    ''' Candidate starts, likeliest first: the start saved for the video (a trim moves it on, so
    ''' it beats the file's own stamps), the time embedded in the file, a time in the file name,
    ''' then the last write time less the length, since a camera writes the file until the
    ''' recording ends. Missing sources are left out and a repeated time is kept once.
    ''' </summary>
    Public Shared Function Likeliest(saved As DateTime?, embedded As DateTime?, path As String,
                                     modified As DateTime?, lengthSeconds As Double) As List(Of Reading)
        Dim times As New List(Of DateTime)
        If saved.HasValue Then times.Add(saved.Value)
        ' The container stores UTC.
        If embedded.HasValue Then times.Add(embedded.Value.ToLocalTime())
        Dim stamp As Match = NameStamp.Match(System.IO.Path.GetFileNameWithoutExtension(path))
        Dim named As DateTime
        ' TryParseExact rejects impossible values such as month 13.
        If stamp.Success AndAlso DateTime.TryParseExact(
               String.Concat(From i As Integer In Enumerable.Range(1, 6) Select stamp.Groups(i).Value),
               "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, named) Then
            times.Add(named)
        End If
        If modified.HasValue Then times.Add(modified.Value.AddSeconds(-lengthSeconds))
        Return times.Distinct().Select(Function(t) New Reading With {.Time = t}).ToList()
    End Function
End Class
