' Parses the bracketed text at the end of a window title into venue type, track, vehicle and start
' time. TryParse accepts two " - " parts (venue and track, no time) or four or more (last is the
' time, the one before it the vehicle), and returns Nothing for any other shape or an unreadable
' time.
Option Strict On

Imports System
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class Rs3SessionTitle
    Public Sub New()
        VenueType = ""
        Track = ""
        Vehicle = ""
    End Sub

    Public Property VenueType As String
    Public Property Track As String
    Public Property Vehicle As String
    Public Property Start As DateTime

    Public ReadOnly Property HasTime As Boolean
        Get
            ' This is false for the two-part form, which leaves Start at DateTime.MinValue.
            Return Start <> DateTime.MinValue
        End Get
    End Property

    Public Shared Function TryParse(windowTitle As String) As Rs3SessionTitle
        If String.IsNullOrWhiteSpace(windowTitle) Then Return Nothing

        ' Extract square brackets: "...  [ VenueType - Track ...]"
        Dim m = Regex.Match(windowTitle, "\[(?<inner>[^\[\]]+)\]\s*$")
        If Not m.Success Then Return Nothing

        ' Split on " - "
        Dim parts = m.Groups("inner").Value.Split({" - "}, StringSplitOptions.None)

        ' Minimal forms:
        ' 2 parts: VenueType - Track (no vehicle/time)
        ' 4+ parts: VenueType - Track(s) - Vehicle - Time
        If parts.Length = 2 Then
            Return New Rs3SessionTitle With {
                .VenueType = parts(0).Trim(),
                .Track = parts(1).Trim(),
                .Start = DateTime.MinValue
            }
        End If

        ' Three parts are rejected because they cannot hold a track, a vehicle and a time.
        If parts.Length < 4 Then Return Nothing

        ' Last part is the time
        Dim timeStr = parts(parts.Length - 1).Trim()

        ' Use exact parse since RS3 uses "yyyy, MMM d h:mm tt" or "yyyy, MMM d H:mm"
        Dim start As DateTime
        Dim fmts = New String() {"yyyy, MMM d h:mm tt", "yyyy, MMM d H:mm"}
        ' The invariant culture is tried before the current culture, so localized month names can
        ' still parse.
        If Not DateTime.TryParseExact(timeStr, fmts, CultureInfo.InvariantCulture, DateTimeStyles.None, start) AndAlso
       Not DateTime.TryParseExact(timeStr, fmts, CultureInfo.CurrentCulture, DateTimeStyles.None, start) Then
            Return Nothing
        End If

        Dim venue = parts(0).Trim()
        Dim vehicle = parts(parts.Length - 2).Trim()
        ' For example, "A - B - C - Car - time" splits into 5 parts, and Skip(1).Take(2) keeps "B"
        ' and "C", which are rejoined as "B - C" so a track name containing " - " stays whole.
        Dim trackparts = parts.Skip(1).Take(parts.Length - 3)
        Dim track = String.Join(" - ", trackparts).Trim

        Return New Rs3SessionTitle With {
          .VenueType = venue,
          .Track = track,
          .Vehicle = vehicle,
          .Start = start
      }
    End Function

End Class
